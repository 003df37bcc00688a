using System;
using System.Collections.Generic;
using System.Windows;

using GARNEMEX.CS.ViewModels;
using GARNEMEX.Plotting.Core.Utilities;
using GARNEMEX.Plotting.Core.Utilities.Randomization;

namespace GARNEMEX.Plotting.Core.DataModel;

public abstract class LineData : BaseViewModel, ILineData
{
    protected static readonly bool UseRandomColors = true;
    public static readonly string REFRESH_EVERTYHING = "REFRESH_EVERTYHING";
    private string _legendName = "";

    /// <summary>
    /// Used by XML Serializer for NextGenDerivedClasses only
    /// XML Serializer needs this but doesn't use it 
    /// </summary>
    [Obsolete("Used for XML Serialization only.")]
    protected LineData()
    {
    }

    protected LineData(string chartName, string seriesName, string legendName)
    {
        ChartName = chartName;
        SeriesName = seriesName;
        // Goes through the property so a change notification is raised.
        LegendName = legendName;
    }

    /// <summary>
    /// Copies names, title and legend/table flags. RowMetaData and MetaDataColumnHeaders start
    /// empty in the clone.
    /// </summary>
    protected LineData(LineData dataToClone)
    {
        ChartName = dataToClone.ChartName;
        ChartTitle = dataToClone.ChartTitle;
        SeriesName = dataToClone.SeriesName;
        LegendName = dataToClone.LegendName;
        ShowInLegend = dataToClone.ShowInLegend;
        ShowInTable = dataToClone.ShowInTable;
    }

    public string LegendName
    {
        get => _legendName;
        set
        {
            _legendName = value;
            NotifyPropertyChanged(nameof(LegendName));
        }
    }

    public abstract void Refresh();

    public string ChartName { get; set; } = "";

    public string ChartTitle { get; set; } = "";

    public string SeriesName { get; set; } = "";

    public bool ShowInLegend { get; set; } = true;

    public bool ShowInTable { get; set; } = true;

    /// <summary>
    /// These lists are read-only references and are filled in place by callers.
    /// </summary>
    public List<List<string>> RowMetaData { get; } = new();

    public List<string> MetaDataColumnHeaders { get; } = new();

    public abstract Type AxisType(Axis axis);

    public abstract Array GetArray(Axis axis);

    public abstract bool IsFlipped(Axis axis);

    public abstract string TableFormat(Axis axis);

    public abstract string AxisName(Axis axis);

    /// <summary>
    /// This gets the axis name with its units. If the units are empty, then only the name will be here.
    /// </summary>
    /// <param name="axis">The axis being asked for</param>
    /// <returns></returns>
    public virtual string GetAxisNameWithUnits(Axis axis)
    {
        var retval = AxisName(axis);
        var unit = GetAxisUnit(axis);
        // GetAxisUnit must not return null. An empty unit gives the bare name, and "Time" with
        // unit "s" gives "Time (s)".
        if (unit.Length > 0)
        {
            retval = retval + " (" + unit + ")";
        }

        return retval;
    }

    /// <summary>
    /// This acts as a general id for the axis.
    /// By default it is the axis name with its units; derived classes may override it.
    /// </summary>
    /// <param name="axis">The axis being asked for</param>
    /// <returns></returns>
    public virtual string GetAxisId(Axis axis)
    {
        // Because the units are part of the id, two axes with the same name but different units
        // get different ids.
        return GetAxisNameWithUnits(axis);
    }

    public abstract AxisAlignment GetAxisAlignment(Axis axis);

    protected abstract void ValidateAxis(Axis axis);

    /// <summary>
    /// This gets the axis unit.
    /// </summary>
    /// <param name="axis">The axis being asked for</param>
    /// <returns></returns>
    public abstract string GetAxisUnit(Axis axis);

    public abstract Visibility GetAxisVisibility(Axis axis);


}
