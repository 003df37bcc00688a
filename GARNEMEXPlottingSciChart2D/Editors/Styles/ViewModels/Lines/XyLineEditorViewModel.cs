using System.Collections.Generic;
using System.Windows.Media;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.DataModel;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.Lines;
/// <summary>
/// View model class for editing lines on an XY plot.
/// </summary>
internal class XyLineEditorViewModel : EditorViewModel
{
    /// <summary>
    /// Null when nothing is selected or the selection is not an XyLineDataViewModel. Every getter
    /// below then returns a fixed default and every setter does nothing.
    /// </summary>
    private XyLineDataViewModel? MySelectedLine => SelectedLine as XyLineDataViewModel;

    /// <summary>
    /// Gets and sets the line type (line, marker, both) of the selected line. 
    /// </summary>
    public PlotType SelectedLineType
    {
        // With no selection this editor shows Line, width 1, Normal style, black fill and stroke,
        // fill pattern 0 and not stepped.
        get => MySelectedLine?.PlotType ?? PlotType.Line;
        set
        {
            // With no usable selection the value is dropped and no change notification is raised.
            if (MySelectedLine == null) { return; }
            MySelectedLine.PlotType = value;
            NotifyPropertyChanged(nameof(SelectedLineType));
        }
    }

    /// <summary>
    /// Gets and sets the line width of the selected line. 
    /// </summary>
    public double SelectedLineWidth
    {
        get => MySelectedLine?.StrokeThickness ?? 1;
        set
        {
            if (MySelectedLine == null) { return; }
            MySelectedLine.StrokeThickness = value;
            NotifyPropertyChanged(nameof(SelectedLineWidth));
        }
    }

    /// <summary>
    /// Gets and sets the line style (solid, dash, dot) of the selected line. 
    /// </summary>
    public LineStyle SelectedLineStyle
    {
        get => MySelectedLine?.LineStyle ?? LineStyle.Normal;
        set
        {
            if (MySelectedLine == null) { return; }
            MySelectedLine.LineStyle = value;
            NotifyPropertyChanged(nameof(SelectedLineStyle));
        }
    }

    /// <summary>
    /// Gets and sets the fill color of the selected line. 
    /// </summary>
    public Color LineFillColor
    {
        get => MySelectedLine?.FillColor ?? Colors.Black;
        set
        {
            if (MySelectedLine == null) { return; }
            MySelectedLine.FillColor = value;
            NotifyPropertyChanged(nameof(LineFillColor));
        }
    }

    /// <summary>
    /// Gets and sets the color of the selected line. 
    /// </summary>
    public Color LineStrokeColor
    {
        get => MySelectedLine?.StrokeColor ?? Colors.Black;
        set
        {
            if (MySelectedLine == null) { return; }
            MySelectedLine.StrokeColor = value;
            NotifyPropertyChanged(nameof(LineStrokeColor));
        }
    }

    /// <summary>
    /// Gets the stroke color of the selected symbol.
    /// </summary>
    public Color SymbolStrokeColor => MySelectedLine?.SymbolStrokeColor ?? Colors.Black;

    /// <summary>
    /// Gets the fill color of the selected symbol.
    /// </summary>
    public Color SymbolFillColor => MySelectedLine?.SymbolFillColor ?? Colors.Black;

    /// <summary>
    /// Gets and sets the <see cref="GARNEMEX.Plotting.Core.DataModel.FillPattern"/> of the selected line. 
    /// </summary>
    public FillPattern SelectedFillPattern
    {
        // The literal 0 converts to the FillPattern member whose value is 0.
        get => MySelectedLine?.FillPattern ?? 0;
        set
        {
            if (MySelectedLine == null) { return; }
            MySelectedLine.FillPattern = value;
            NotifyPropertyChanged(nameof(SelectedFillPattern));
        }
    }

    /// <summary>
    /// Gets and sets whether to use digital line. 
    /// </summary>
    public bool IsStepped
    {
        get => MySelectedLine?.UseDigitalLine ?? false;
        set
        {
            if (MySelectedLine == null) { return; }
            MySelectedLine.UseDigitalLine = value;
            NotifyPropertyChanged(nameof(IsStepped));
        }
    }

    /// <summary>
    /// Gets the possible line types.
    /// </summary>
    public List<PlotType> LineTypes { get; } = new List<PlotType>();

    /// <summary>
    /// Gets the possible line styles.
    /// </summary>
    public List<LineStyle> LineStyles { get; } = new List<LineStyle>();

    /// <summary>
    /// Gets the possible line widths.
    /// </summary>
    public List<double> LineWidths { get; } = new List<double>();

    /// <summary>
    /// Gets the fill patterns.
    /// </summary>
    public List<FillPattern> FillPatterns { get; } = new List<FillPattern>();

    /// <summary>
    /// Initializes a new instance of the <see cref="XyLineEditorViewModel"/> class.
    /// </summary>
    /// <param name="dataModel"></param>
    public XyLineEditorViewModel(LinesAndSymbolsEditorModel dataModel) : base(dataModel)
    {
        // The choice lists are filled once here and do not change when the selection changes.
        LinesAndSymbolsUtilities.CollectEnum<PlotType>(LineTypes);
        LinesAndSymbolsUtilities.CollectEnum<LineStyle>(LineStyles);
        LinesAndSymbolsUtilities.CollectEnum<FillPattern>(FillPatterns);
        LinesAndSymbolsUtilities.IncrementNumber(LineWidths, 0d, 10d, 1d);
    }

    /// <inheritdoc />
    protected override void SelectedLineChanged()
    {
        // Every bindable getter here reads from the selected line, so all of them are raised again
        // on a selection change. A property added to this class must also be listed here, or its
        // control keeps showing the previous line's value.
        NotifyPropertyChanged(nameof(SelectedLineType));
        NotifyPropertyChanged(nameof(SelectedLineWidth));
        NotifyPropertyChanged(nameof(SelectedLineStyle));
        NotifyPropertyChanged(nameof(LineFillColor));
        NotifyPropertyChanged(nameof(LineStrokeColor));
        // The symbol colours are read-only in this editor, but they still depend on the selected
        // line and so need refreshing too.
        NotifyPropertyChanged(nameof(SymbolStrokeColor));
        NotifyPropertyChanged(nameof(SymbolFillColor));
        NotifyPropertyChanged(nameof(SelectedFillPattern));
        NotifyPropertyChanged(nameof(IsStepped));
    }

    /// <inheritdoc />
    internal override bool CanEdit(ILineData lineData)
    {
        // Only numeric and time series lines are accepted, the same test as in
        // XyLinesAndSymbolsViewModel.
        return lineData is NumericLineData || lineData is TimeSeriesLineData;
    }
}
