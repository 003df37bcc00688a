/*
 * Extends a series for three-dimensional plots with X, Y and Z names, value types, flip flags,
 * visibility and units, plus a per-axis log-scale query.
 */
using System.Windows;

namespace GARNEMEX.Plotting.Core.DataModel
{
    public interface ILineData3D: ILineData
    {
        string XAxisName { get; set; }
        string YAxisName { get; set; }
        string ZAxisName { get; set; }
        Type XType { get; }
        Type YType { get; }
        Type ZType { get; }
        bool FlipXAxisValues { get; set; }
        bool FlipYAxisValues { get; set; }
        bool FlipZAxisValues { get; set; }
        
        bool UseLogAxis(Axis axis);
        Visibility XAxisVisibility { get; set; }
        Visibility YAxisVisibility { get; set; }
        Visibility ZAxisVisibility { get; set; }
        string XUnit { get; set; }
        string YUnit { get; set; }
        string ZUnit { get; set; }
    }
}
