/*
 * Maps the core library's axis alignment values onto SciChart's AxisAlignment, so core data-model
 * settings can be applied to SciChart axes.
 */
using SciChart.Charting.Visuals.Axes;
using System;
using HECPL = GARNEMEX.Plotting.Core;


namespace GARNEMEX.Plotting.SciChart2D.DataModel
{
    static class AxisAlignmentConverter
    {
        public static AxisAlignment Convert(HECPL.DataModel.AxisAlignment alignment)
        {
            // Any core value without a case below (anything but Bottom, Left, Right or Top) falls
            // through and returns SciChart's Default alignment.
            AxisAlignment axisAlignment = AxisAlignment.Default;
            switch (alignment)
            {
                case HECPL.DataModel.AxisAlignment.Bottom:
                    axisAlignment = AxisAlignment.Bottom;
                    break;
                case HECPL.DataModel.AxisAlignment.Left:
                    axisAlignment = AxisAlignment.Left;
                    break;
                case HECPL.DataModel.AxisAlignment.Right:
                    axisAlignment = AxisAlignment.Right;
                    break;
                case HECPL.DataModel.AxisAlignment.Top:
                    axisAlignment = AxisAlignment.Top;
                    break;
            }
            return axisAlignment;
        }
    }
}
