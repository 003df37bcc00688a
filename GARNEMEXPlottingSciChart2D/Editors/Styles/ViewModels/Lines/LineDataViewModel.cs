using GARNEMEX.CS.ViewModels;
using GARNEMEX.Plotting.Core.DataModel;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.Lines;

/// <summary>
/// A class for managing lines and maintaining the selection state.
/// </summary>
public abstract class LineDataViewModel : BaseViewModel
{
    /// <summary>
    /// Gets the underlying <see cref="ILineData"/>.
    /// </summary>
    /// <value>The <see cref="ILineData"/>.</value>
    public ILineData LineData { get; }

    /// <summary>
    /// Gets the name of the series.
    /// </summary>
    public string Series => LineData.SeriesName;

    /// <summary>
    /// Gets or sets the display name in the legend.
    /// </summary>
    public string LegendName
    {
        // The legend name is read from the line data each time. Nothing is cached, so the getter
        // reflects later changes made to the line data.
        get => LineData.LegendName;
        set
        {
            LineData.LegendName = value;
            NotifyPropertyChanged(nameof(LegendName));
        }
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="LineDataViewModel" /> class.
    /// </summary>
    /// <param name="lineData">The line data.</param>
    public LineDataViewModel(ILineData lineData)
    {
        // Subclasses may hide LineData with a narrower type. Both members then refer to the object
        // passed in here.
        LineData = lineData;
    }
}
