using GARNEMEX.Plotting.SciChart2D.DataModel;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.Lines;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.DataModel;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.XyEditor;

/// <summary>
/// View model class for line and symbol editing for XY plots. 
/// </summary>
internal class XyLinesAndSymbolsViewModel : EditorViewModel
{
    /// <summary>
    /// Gets the LineEditorViewModel.
    /// </summary>
    public XyLineEditorViewModel LineEditorViewModel { get; }

    /// <summary>
    /// Gets the SymbolEditorViewModel.
    /// </summary>
    public SymbolEditorViewModel SymbolEditorViewModel { get;}

    /// <summary>
    /// Initializes a new instance of the <see cref="XyLinesAndSymbolsViewModel"/> class.
    /// </summary>
    public XyLinesAndSymbolsViewModel(LinesAndSymbolsEditorModel dataModel) : base(dataModel)
    {
        // Both child editors are built on the same data model, so they work against the same set
        // of lines.
        LineEditorViewModel = new XyLineEditorViewModel(DataModel);
        SymbolEditorViewModel = new SymbolEditorViewModel(DataModel);
    }

    /// <inheritdoc />
    protected override void SelectedLineChanged()
    {
        // Each selection change is forwarded to both child editors, so the line and symbol panels
        // show the same series.
        LineEditorViewModel.SelectedLine = SelectedLine;
        SymbolEditorViewModel.SelectedLine = SelectedLine;
    }

    /// <inheritdoc />
    internal override bool CanEdit(ILineData value)
    {
        // This is the same test as XyLineEditorViewModel.CanEdit. Keeping them equal means the
        // line editor is handed only lines it accepts.
        return value is NumericLineData || value is TimeSeriesLineData;
    }
}
