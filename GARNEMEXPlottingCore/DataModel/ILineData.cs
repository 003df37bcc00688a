/*
 * Describes one plotted series to the charts: its naming and legend or table flags, and per-axis
 * queries for the data array, value type, flip, table format, name, units, alignment, id and
 * visibility. It also raises change notifications.
 */
using System.ComponentModel;
using System.Windows;

namespace GARNEMEX.Plotting.Core.DataModel
{
    public interface ILineData : INotifyPropertyChanged
    {
        string ChartName { get; }
        string ChartTitle { get; }
        string SeriesName { get; }
        string LegendName { get; set; }
        bool ShowInLegend { get; }
        bool ShowInTable { get; }
        void Refresh();
        Type AxisType(Axis axis);
        Array GetArray(Axis axis);
        bool IsFlipped(Axis axis);
        string TableFormat(Axis axis);
        string AxisName(Axis axis);
        AxisAlignment GetAxisAlignment(Axis axis);
        string GetAxisUnit(Axis axis);
        string GetAxisNameWithUnits(Axis axis);
        string GetAxisId(Axis axis);
        Visibility GetAxisVisibility(Axis axis);
    }
}
