using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.SciChart2D.DataModel.HeatMap;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.DataModel;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.HeatmapEditor;

/// <summary>
/// View model class for line and symbol editing for heatmap plots. 
/// </summary>
internal class HeatmapLinesAndSymbolsViewModel : EditorViewModel
{
    /// <summary>
    /// Gets the SymbolEditorViewModel.
    /// </summary>
    public SymbolEditorViewModel SymbolEditorViewModel { get; }

    /// <summary>
    /// Initializes a new instance of the <see cref="HeatmapLinesAndSymbolsViewModel"/> class.
    /// </summary>
    public HeatmapLinesAndSymbolsViewModel(LinesAndSymbolsEditorModel dataModel) : base(dataModel)
    {
        // Heat maps get a symbol editor only. No line editor is created for them.
        SymbolEditorViewModel = new SymbolEditorViewModel(DataModel);
    }

    /// <inheritdoc />
    protected override void SelectedLineChanged()
    {
        // Forward to symbols editor
        SymbolEditorViewModel.SelectedLine = SelectedLine;
    }

    /// <inheritdoc />
    internal override bool CanEdit(ILineData value)
    {
        // Any IHeatMapData implementation is accepted. The XY editors, by contrast, test for
        // concrete classes.
        return value is IHeatMapData;
    }
}
