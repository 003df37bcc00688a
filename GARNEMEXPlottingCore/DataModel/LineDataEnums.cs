/*
 * Lists the places a series' axis can sit on a chart and the fill patterns a series can use.
 */
using System.Windows;

namespace GARNEMEX.Plotting.Core.DataModel
{
    public enum AxisAlignment
    {
        Right,
        Left,
        Top,
        Bottom,
        Default,
    }

    public enum FillPattern
    {
        Solid,
        ForwardSlash,
        BackSlash,
        CrossHatch,
        HorizontalLines,
        VerticalLines,
        StraightHatch,
    }
}
