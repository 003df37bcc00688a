/*
 * Maps the plotting layer's PositionType onto SciChart's AnnotationCoordinateMode, one case for
 * each of the four values.
 */
using SciChart.Charting.Visuals.Annotations;

namespace GARNEMEX.Plotting.SciChart2D.Annotations;

internal static class PositionTypeConverter
{
    public static AnnotationCoordinateMode Convert(PositionType type)
    {
        // Stays Absolute for any PositionType value that matches none of the cases below.
        AnnotationCoordinateMode mode = AnnotationCoordinateMode.Absolute;
        switch (type)
        {
            case PositionType.Absolute:
                mode = AnnotationCoordinateMode.Absolute;
                break;

            case PositionType.Relative:
                mode = AnnotationCoordinateMode.Relative;
                break;

            case PositionType.RelativeX:
                mode = AnnotationCoordinateMode.RelativeX;
                break;

            case PositionType.RelativeY:
                mode = AnnotationCoordinateMode.RelativeY;
                break;
        }

        return mode;
    }
}
