/*
 * Builds the styles editor's list of series, its table rows, a preview chart and the current style
 * editor. SetData hands the data to the model, then makes one view model and one table row per
 * item the model holds. Choosing a table row sets SelectedItem, which shows only that series on
 * the chart. It then keeps the current editor if that editor can edit the new series, or makes a
 * fitting one, and passes it the selection. Save only delegates to the model.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using GARNEMEX.CS.Collections;
using GARNEMEX.CS.ViewModels;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using GARNEMEX.Plotting.SciChart2D.DataModel.HeatMap;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.DataModel;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.HeatmapEditor;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.Lines;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.XyEditor;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.XyyEditor;
using GARNEMEX.Plotting.SciChart2D.ViewModel;
using NLog;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels
{
    internal class LinesAndSymbolsEditorViewModel : BaseViewModel
    {
        /// <summary>
        /// Preview chart; the constructor strips its modifiers, annotations, mouse position and
        /// legend so only the selected series is drawn.
        /// </summary>
        public SciChart2DChartViewModel ChartViewModel { get; } = new();

        public CustomObservableCollection<LineDataViewModel> LineDataViewModels { get; } = new();

        public ObservableCollection<LineDataTableRowViewModel> TableRows { get; } = new CustomObservableCollection<LineDataTableRowViewModel>();

        private LineDataViewModel _selectedItem;
        private LineDataTableRowViewModel _selectedRow;

        private EditorViewModel _editorViewModel;

        private static readonly NLog.Logger Logger = NLog.LogManager.GetCurrentClassLogger();

        public EditorViewModel EditorViewModel
        {
            get => _editorViewModel;
            set
            {
                _editorViewModel = value;
                NotifyPropertyChanged(nameof(EditorViewModel));
            }
        } 

        /// <summary>
        /// A null row clears SelectedItem too, which empties the chart.
        /// </summary>
        public LineDataTableRowViewModel SelectedTableRow
        {
            get => _selectedRow;
            set
            {
                _selectedRow = value;
                SelectedItem = _selectedRow?.LineData;
                NotifyPropertyChanged(nameof(SelectedTableRow));
            }
        }

        /// <summary>
        /// UpdateSelectedItem runs before this property's own notification, so any EditorViewModel
        /// change is raised first.
        /// </summary>
        public LineDataViewModel SelectedItem
        {
            get => _selectedItem;
            set
            {
                _selectedItem = value;
                UpdateSelectedItem();
                NotifyPropertyChanged(nameof(SelectedItem));
            }
        }

        public LinesAndSymbolsEditorModel DataModel { get; }

        public LinesAndSymbolsEditorViewModel()
        {
            DataModel = new LinesAndSymbolsEditorModel();

            ChartViewModel.ModifierGroup.ChildModifiers.Clear();
            ChartViewModel.Annotations.Clear();
            ChartViewModel.MousePositionVisibility = System.Windows.Visibility.Collapsed;
            ChartViewModel.LegendVisibility = System.Windows.Visibility.Collapsed;
        }

        /// <summary>
        /// The model is filled first because the loop reads DataModel.Data, not the argument. Both
        /// collections are cleared together so each view model has exactly one row.
        /// </summary>
        public void SetData(IEnumerable<LineData> lineData)
        {
            DataModel.SetData(lineData);

            LineDataViewModels.Clear();
            TableRows.Clear();

            foreach (var sciLineData in DataModel.Data)
            {
                LineDataViewModel lineDataViewModel;
                // Xyy is tested before heat map, and anything else is wrapped as Xy, so every item
                // gets a view model.
                if (sciLineData is IXyySciLineData2D)
                {
                    lineDataViewModel = new XyyLineDataViewModel(sciLineData as IXyySciLineData2D);
                }
                else if (sciLineData is IHeatMapData)
                {
                    lineDataViewModel = new HeatmapDataViewModel(sciLineData as IHeatMapData);
                }
                else
                {
                    lineDataViewModel = new XyLineDataViewModel(sciLineData);
                }
                LineDataViewModels.Add(lineDataViewModel);
                TableRows.Add(new LineDataTableRowViewModel(lineDataViewModel));
            }
        }

        public bool Save()
        {
            return DataModel.Save();
        }

        private void UpdateSelectedItem()
        {
            var lineDataViewModel = _selectedItem?.LineData;
            // The chart's series are replaced by the selected one alone, or cleared when none is.
            ChartViewModel.LineData.Set(lineDataViewModel == null ? new ILineData[0] : new[] {lineDataViewModel}, true);

            // "!= true" also covers having no editor yet. When the selection is null no branch
            // matches, so the old editor stays in place.
            if (_editorViewModel?.CanEdit(lineDataViewModel) != true)
            {
                if (lineDataViewModel is IHeatMapData)
                {
                    EditorViewModel = new HeatmapLinesAndSymbolsViewModel(DataModel);
                }
                else if (lineDataViewModel is IXyySciLineData2D)
                {
                    EditorViewModel = new XyyLinesAndSymbolsViewModel(DataModel);
                }
                else if (lineDataViewModel != null)
                {
                    EditorViewModel = new XyLinesAndSymbolsViewModel(DataModel);
                }
            }
            
            // Runs for a reused editor as well as a new one; a null selection is passed on as
            // null.
            if (EditorViewModel != null) EditorViewModel.SelectedLine = _selectedItem;
        }
    }
}
