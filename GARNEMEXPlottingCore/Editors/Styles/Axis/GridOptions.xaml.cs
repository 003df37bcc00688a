/*
 * Lets the user edit axis grid and tick options once and apply them to several charts. GridOptions
 * and GridOptionsWindow each set their DataContext to a view model built from the charts' axis
 * view models. That view model starts from the first chart's settings and sets Modified when any
 * of six settings changes. ApplyChanges copies its settings into every chart's axis view model and
 * clears Modified. In the window, OK applies and closes, Apply applies and stays open, and Cancel
 * closes without copying anything back.
 */
using GARNEMEX.Plotting.Core.ViewModel;

using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Markup;

using Button = System.Windows.Controls.Button;
using TextBox = System.Windows.Controls.TextBox;
using UserControl = System.Windows.Controls.UserControl;
using Window = System.Windows.Window;

namespace GARNEMEX.Plotting.Core.Editors.Styles.Axis
{
    /// <summary>
    /// Interaction logic for GridOptions.xaml
    /// </summary>
    public partial class GridOptions : UserControl
    {
        public GridOptions()
        {
            InitializeComponent();
        }
        public GridOptions(IEnumerable<ChartViewModel> charts) : this()
        {
            DataContext = new GridOptionsViewModel(charts);
        }
    }

    public class GridOptionsViewModel : ChartAxisViewModel
    {
        #region Members

        private bool _modified = false;
        /// <summary>
        /// These are the charts' own axis view models, not copies, so ApplyChanges changes the
        /// charts directly.
        /// </summary>
        private readonly List<ChartAxisViewModel> _axisViewModels = new();

        #endregion

        #region Properties

        public bool Modified { get { return _modified; } set { _modified = value; NotifyPropertyChanged(nameof(Modified)); } }

        #endregion

        #region Constructors

        public GridOptionsViewModel(IEnumerable<ChartViewModel> charts)
        {
            _axisViewModels.AddRange(charts.Select(chart => chart.AxisViewModel));
            // With no charts the editor keeps the base defaults. Otherwise, if three charts
            // differ, the editor shows only the first chart's values, and applying them overwrites
            // the other two.
            if (_axisViewModels.Any())
                CopyViewModelSettings(_axisViewModels[0]);
        }
        #endregion

        #region Public functions

        /// <summary>
        /// Functions to push the changes in the viewModel to the selected charts
        /// </summary>
        public void ApplyChanges()
        {
            // Copies in the reverse direction to the constructor: this editor is the source and
            // each chart is the target.
            foreach (var axisVm in _axisViewModels)
                axisVm.CopyViewModelSettings(this);
            // Cleared only after every chart has been updated, so Modified reflects edits made
            // since the last apply.
            Modified = false;
        }

        #endregion

        #region Private functions

        /// <summary>
        /// Each override below handles a change notification from the base class. A change to any
        /// of these six settings marks the editor as having unapplied edits.
        /// </summary>
        protected override void AxisLabelFontSizeChanged()
        {
            Modified = true;
        }

        protected override void AxisTitleFontSizeChanged()
        {
            Modified = true;
        }

        protected override void ShowMajorGridLinesChanged()
        {
            Modified = true;
        }

        protected override void ShowMajorTicksChanged()
        {
            Modified = true;
        }

        protected override void ShowMinorGridLinesChanged()
        {
            Modified = true;
        }

        protected override void ShowMinorTicksChanged()
        {
            Modified = true;
        }
        #endregion
    }

    /// <summary>
    /// Interaction logic for GridOptionsWindow.xaml
    /// </summary>
    public partial class GridOptionsWindow
    {
        private readonly IEnumerable<ChartAxisViewModel> _chartVms;

        public GridOptionsWindow()
        {
            InitializeComponent();
        }

        public GridOptionsWindow(IEnumerable<ChartViewModel> charts) : this()
        {
            DataContext = new GridOptionsWindowViewModel(charts);
            _chartVms = charts.Select(chart => chart.AxisViewModel);
        }

        private void BtnOK_Click(object sender, RoutedEventArgs e)
        {
            var gridVm = DataContext as GridOptionsWindowViewModel;
            // The DataContext is null when the window was made with the parameterless constructor.
            // In that case OK does nothing and the window stays open.
            if (gridVm != null)
            {
                gridVm.ApplyChanges();
                Close();
            }
        }

        private void BtnApply_Click(object sender, RoutedEventArgs e)
        {
            var gridVm = DataContext as GridOptionsWindowViewModel;
            gridVm?.ApplyChanges();
        }

        private void BtnCancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Records the size after the first layout as the minimum, so the user can enlarge the
            // window but not shrink it below its initial size.
            MinHeight = ActualHeight;
            MinWidth = ActualWidth;
        }
    }

    public class GridOptionsWindowViewModel
    {
        public GridOptionsViewModel ViewModel { get; }

        public GridOptionsWindowViewModel(IEnumerable<ChartViewModel> charts)
        {
            ViewModel = new GridOptionsViewModel(charts);
        }

        public void ApplyChanges()
        {
            ViewModel.ApplyChanges();
        }
    }
}
