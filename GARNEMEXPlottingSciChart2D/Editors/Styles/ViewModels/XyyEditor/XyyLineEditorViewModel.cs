/*
 * Extends the Xy line editor with two sub-editors, one for the Y0 line and one for the Y1 line of
 * an Xyy series. Both are rebuilt on every selection change, or set to null when the selection is
 * not Xyy. The constructor fills the LineWidths option list.
 */
using System.Collections.Generic;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.DataModel;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.Lines;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.XyyEditor
{
    internal class XyyLineEditorViewModel : XyLineEditorViewModel
    {
        /// <summary>
        /// Null when the selection is not an XyyLineDataViewModel, which leaves both sub-editors
        /// null.
        /// </summary>
        private XyyLineDataViewModel MyLineData => SelectedLine as XyyLineDataViewModel;
        public List<double> LineWidths { get; } = new List<double>();

        private Y0LineEditorViewModel _y0LineData;
        public Y0LineEditorViewModel Y0LineData
        {
            get => _y0LineData;
            set
            {
                _y0LineData = value;
                NotifyPropertyChanged(nameof(Y0LineData));
            }
        }

        private Y1LineEditorViewModel _y1LineData;
        public Y1LineEditorViewModel Y1LineData
        {
            get => _y1LineData;
            set
            {
                _y1LineData = value;
                NotifyPropertyChanged(nameof(Y1LineData));
            }
        }


        public XyyLineEditorViewModel(LinesAndSymbolsEditorModel dataModel) : base(dataModel)
        {
            LinesAndSymbolsUtilities.IncrementNumber(LineWidths, 0, 10, 1);
        }

        protected override void SelectedLineChanged()
        {
            base.SelectedLineChanged();
            // The base runs first so its own properties refresh. New sub-editors are made rather
            // than retargeted, and the setters raise changes so bindings pick up the new
            // instances.
            Y0LineData = MyLineData == null ? null : new Y0LineEditorViewModel(MyLineData.LineData);
            Y1LineData = MyLineData == null ? null : new Y1LineEditorViewModel(MyLineData.LineData);
            NotifyPropertyChanged(nameof(IsStepped));
        }
    }
}
