/*
 * Pairs a symbol editor and an Xyy line editor over the same data model, forwarding each selection
 * to both. Because CanEdit accepts only Xyy data, the owner keeps this editor while the selection
 * stays Xyy.
 */
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.DataModel;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.Lines;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.XyyEditor
{
    internal class XyyLinesAndSymbolsViewModel : EditorViewModel
    {
        public XyyLineEditorViewModel XyyLineEditorViewModel { get; }
        public SymbolEditorViewModel SymbolEditorViewModel { get; }

        public XyyLinesAndSymbolsViewModel(LinesAndSymbolsEditorModel dataModel) : base(dataModel)
        {
            SymbolEditorViewModel = new SymbolEditorViewModel(dataModel);
            XyyLineEditorViewModel = new XyyLineEditorViewModel(dataModel);
        }

        protected override void SelectedLineChanged()
        {
            // Each child raises its own notifications when its SelectedLine is set.
            SymbolEditorViewModel.SelectedLine = SelectedLine;
            XyyLineEditorViewModel.SelectedLine = SelectedLine;
        }

        /// <summary>
        /// Also false for null, so clearing the selection never counts as editable here.
        /// </summary>
        internal override bool CanEdit(ILineData value)
        {
            return value is IXyySciLineData2D;
        }
    }
}
