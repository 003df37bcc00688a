using GARNEMEX.CS.ViewModels;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.DataModel;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.Lines;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels
{
    /// <summary>
    /// Base of the line and symbol editors: works on the lines of one editor model and follows the
    /// line selected in the editor window.
    /// </summary>
    internal abstract class EditorViewModel : BaseViewModel
    {
        private LineDataViewModel _selectedLine;

        protected EditorViewModel(LinesAndSymbolsEditorModel dataModel)
        {
            DataModel = dataModel;
        }

        protected LinesAndSymbolsEditorModel DataModel { get; }

        public LineDataViewModel SelectedLine
        {
            get => _selectedLine;
            set
            {
                _selectedLine = value;
                SelectedLineChanged();
                NotifyPropertyChanged(nameof(SelectedLine));
            }
        }

        /// <summary>Called after each change of <see cref="SelectedLine"/>.</summary>
        protected abstract void SelectedLineChanged();

        /// <summary>Whether this editor can edit the line.</summary>
        internal abstract bool CanEdit(ILineData value);
    }
}
