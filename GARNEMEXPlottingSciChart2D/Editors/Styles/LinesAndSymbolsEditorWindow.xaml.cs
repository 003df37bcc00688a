using System.Collections.Generic;
using System.Windows;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Styles
{
    /// <summary>
    /// Edits the line and symbol styles of a plot's series on copies; OK and Apply copy the styles
    /// back to the series.
    /// </summary>
    public partial class LinesAndSymbolsEditorWindow : Window
    {
        private readonly LinesAndSymbolsEditorViewModel _viewModel = new LinesAndSymbolsEditorViewModel();

        public LinesAndSymbolsEditorWindow()
        {
            InitializeComponent();
            DataContext = _viewModel;
        }

        public void SetData(IEnumerable<LineData> lineData)
        {
            _viewModel.SetData(lineData);
            if (_viewModel.TableRows.Count > 0)
            {
                _viewModel.SelectedTableRow = _viewModel.TableRows[0];
            }
        }

        private void OkClicked(object sender, RoutedEventArgs e)
        {
            _viewModel.Save();
            Close();
        }

        private void ApplyClicked(object sender, RoutedEventArgs e)
        {
            _viewModel.Save();
        }
    }
}
