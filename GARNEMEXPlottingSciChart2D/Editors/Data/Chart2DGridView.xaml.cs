using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Collections.ObjectModel;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using System.Collections.Generic;
using System.ComponentModel;
using System.Text;
using GARNEMEX.CS.Collections;
using GARNEMEX.Plotting.Core;
using GARNEMEX.Plotting.Core.DataModel.MetaData;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Data
{
    /// <summary>
    /// Interaction logic for Chart2DGridView.xaml
    /// </summary>
    public partial class Chart2DGridView : UserControl, EditedRow2DViewProvider
    {
        public static readonly DependencyProperty FrozenColumnCountDependencyProperty
            = DependencyProperty.Register(nameof(FrozenColumnCount),
                                          typeof(int),
                                          typeof(Chart2DGridView));

        public static readonly DependencyProperty ReadOnlyDependencyProperty
            = DependencyProperty.Register(nameof(ReadOnly),
                                          typeof(bool),
                                          typeof(Chart2DGridView));

        public static readonly DependencyProperty CollapseXAxisDependencyProperty
            = DependencyProperty.Register(nameof(CollapseXAxis),
                                          typeof(bool),
                                          typeof(Chart2DGridView));

        public static readonly DependencyProperty NumberDecimalPlacesShownProperty
            = DependencyProperty.Register(nameof(NumberDecimalPlacesShown),
                                          typeof(int),
                                          typeof(Chart2DGridView));

        public static readonly DependencyProperty FormatDateTimeFuncProperty
            = DependencyProperty.Register(nameof(FormatDateTimeFunc),
                                          typeof(Func<DateTime, string>),
                                          typeof(Chart2DGridView));

        /// <summary>
        /// Line Data that maintains selected indices
        /// </summary>
        private readonly List<SciLineData> _lineData = new List<SciLineData>();

        /// <summary>
        /// Meta data associated with the set of line data.
        /// </summary>
        private readonly List<IChartMetaData> _metaData = new List<IChartMetaData>();

        /// <summary>
        /// track if updating the selected index via line data update
        /// </summary>
        private bool _ignoreUpdatedIndex;
        /// <summary>
        /// track if updating the selected cell directly
        /// </summary>
        private bool _selectingRows;

        /// <summary>
        /// Row model that provides the rows to be observed by the data grid.
        /// </summary>
        public CustomObservableCollection<Row2DViewModel> RowModel { get; set; }
            = new CustomObservableCollection<Row2DViewModel>();

        /// <summary>
        /// Collection of all the columns
        /// </summary>
        public ObservableCollection<DataGridColumn> ColumnCollection { get; set; }
            = new CustomObservableCollection<DataGridColumn>();

        /// <summary>
        /// Edited Row model to make available to outside sources.
        /// </summary>
        public Row2DViewModel EditedRow2DViewModel { get; private set; }

        /// <summary>
        /// The number of columns the user can't change.
        /// </summary>
        public int FrozenColumnCount
        {
            get { return (int)GetValue(FrozenColumnCountDependencyProperty); }
            set { SetValue(FrozenColumnCountDependencyProperty, value); }
        }

        /// <summary>
        /// If read only then the user can't edit the underlying data.
        /// </summary>
        public bool ReadOnly
        {
            get { return (bool)GetValue(ReadOnlyDependencyProperty); }
            set { SetValue(ReadOnlyDependencyProperty, value); }
        }

        /// <summary>
        /// Number of decimal places to show.
        /// </summary>
        public int NumberDecimalPlacesShown
        {
            get { return (int)GetValue(NumberDecimalPlacesShownProperty); }
            set {
                SetValue(NumberDecimalPlacesShownProperty, value);
            }
        }

        /// <summary>
        /// Function used to format date time values for display.
        /// </summary>
        public Func<DateTime, string> FormatDateTimeFunc
        {
            get { return GetValue(FormatDateTimeFuncProperty) as Func<DateTime, string>; }
            set
            {
                SetValue(FormatDateTimeFuncProperty, value);
            }
        }

        public bool CollapseXAxis
        {
            get { return (bool) GetValue(CollapseXAxisDependencyProperty); }
            set
            {

                if (CollapseXAxis == value)
                {
                    return;
                }

                // set value then alter our rows.
                SetValue(CollapseXAxisDependencyProperty, value);

                if (value)
                {
                    // CollapseXAxis adds one frozen column while it is on; turning it off takes
                    // that column away again, which keeps this count equal to what
                    // UpdateFrozenColumnCount computes.
                    FrozenColumnCount++;
                }
                else
                {
                    FrozenColumnCount--;
                }
            }
        }

        public Chart2DGridView()
        {
            // fix our frozen column count
            FrozenColumnCount = 1;

            InitializeComponent();

            // needed for the binding to work properly
            Table.DataContext = this;

            NumberDecimalPlacesShown = 2;

        }

        /// <summary>
        /// Set the stored line data.
        /// </summary>
        /// <param name="lineData"></param>
        public void SetLineData(IEnumerable<SciLineData> lineData, List<IChartMetaData> metaData)
        {
            ClearLineData();
            AddLineData(lineData, metaData);
        }

        /// <summary>
        /// Clear the line data.
        /// </summary>
        public void ClearLineData()
        {
            // detach from all the line data
            foreach (SciLineData source in _lineData)
            {
                // Handlers are removed with the same empty property name they were added with, so
                // the control stops hearing from series it no longer shows.
                PropertyChangedEventManager.RemoveHandler(source, LinePropertyChanged, string.Empty);
            }

            // Clear old values
            _lineData.Clear();
            _metaData.Clear();
            // Columns and rows are rebuilt from scratch by AddLineData, so everything has to be
            // cleared here first.
            ColumnCollection.Clear();
            RowModel.Clear();

            // Ensure nothing is selected
            Table.SelectedItems.Clear();
        }

        /// <summary>
        /// Add the lines to the table of data.
        /// </summary>
        /// <param name="lineData"></param>
        /// <param name="metaDataList"></param>
        public void AddLineData(IEnumerable<SciLineData> lineData, List<IChartMetaData> metaDataList)
        {

            // Register for changes
            foreach (var source in lineData)
            {
                // The empty property name means the handler receives every property change of the
                // series.
                PropertyChangedEventManager.AddHandler(source, LinePropertyChanged, string.Empty);
            }

            // Store new data so we can reselect on thingsm
            _lineData.AddRange(lineData);
            // Row models hold references to _lineData and _metaData, so these lists have to be
            // filled before BuildRowModels runs.
            _metaData.AddRange(metaDataList);

            // build needed rows
            BuildRowModels(lineData);
            // Build needed columns
            BuildColumns(lineData);

            // Fix the frozen columns
            UpdateFrozenColumnCount();
        }

        /// <summary>
        /// When a property changes from one of the line data objects.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void LinePropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // A SelectedIndices change that this control raised itself is skipped, so selection
            // does not bounce between the grid and the series.
            if (e.PropertyName.Equals(nameof(SciLineData.SelectedIndices)) &&
                !_ignoreUpdatedIndex)
            {
                SelectRows(_lineData);
                return;
            }

            // Any property whose name contains "Data" refreshes every row.
            if (e.PropertyName.Contains("Data"))
            {
                RowModel.Refresh();
            }
        }

        private void UpdateFrozenColumnCount()
        {
            // The ordinate column, the shared X column when it is collapsed, and one column per
            // meta data entry stay frozen; for example, collapsed with two meta data entries gives
            // 1 + 1 + 2 = 4.
            FrozenColumnCount = 1 + (CollapseXAxis ? 1 : 0) + _metaData.Count;
        }

        /// <summary>
        /// Select the given cells in the data grid based on the rows.
        /// </summary>
        /// <param name="lineData"></param>
        private void SelectRows(List<SciLineData> lineData)
        {
            // Also guards against re-entry, since changing SelectedCells fires
            // Grid_SelectedCellsChanged.
            if (lineData == null || _selectingRows)
            {
                return;
            }

            // get all selected rows
            List<DataGridCellInfo> newCells = new List<DataGridCellInfo>();
            int index = 0;
            foreach (SciLineData tsData in lineData)
            {
                var selectedIndices = tsData.SelectedIndices;
                if (selectedIndices != null)
                {
                    // Every selected index is used as a row number, so it has to be less than
                    // RowModel.Count.
                    foreach (var displayIndex in ConvertLineDataIndexToDisplayIndex(index))
                    {
                        foreach (var selectedIndex in selectedIndices)
                        {
                            DataGridCellInfo cellInfo = new DataGridCellInfo(RowModel[selectedIndex], ColumnCollection[displayIndex]);
                            newCells.Add(cellInfo);
                        }
                    }
                }
                // index moves on for every series, so it stays in step with the series list.
                index++;
            }
            _selectingRows = true;
            Table.SelectedCells.Clear();
            foreach (DataGridCellInfo cellInfo in newCells)
            {
                // The same cell can come up twice, for example the shared X column when it is
                // collapsed, so duplicates are skipped.
                if (!Table.SelectedCells.Contains(cellInfo))
                {
                    Table.SelectedCells.Add(cellInfo);
                }
            }
            _selectingRows = false;
        }

        #region Row Building


        /// <summary>
        /// Build any new rows, and indicate what line data has been added. That way we can build ones that are missing.
        /// </summary>
        /// <param name="addedLines"></param>
        private void BuildRowModels(IEnumerable<SciLineData> addedLines)
        {
            // Rows are shared by all series, so the row count becomes the longest XArray among all
            // stored series; for example, lengths of 10 and 25 give 25 rows.
            int currentCount = RowModel.Count;
            int maxCount = 0;
            foreach (SciLineData lineData in _lineData)
            {
                int lineCount = lineData.XArray.Length;
                maxCount = Math.Max(maxCount, lineCount);
            }

            int rowsNeeded = maxCount - currentCount;

            List<Row2DViewModel> newRowModels = new List<Row2DViewModel>();

            if (rowsNeeded > 0)
            {
                for (int i = 0; i < rowsNeeded; i++)
                {
                    // Each new row gets its absolute index, continuing on from the rows that
                    // already exist.
                    newRowModels.Add(new Row2DViewModel(currentCount + i, _lineData, _metaData, NumberDecimalPlacesShown, FormatDateTimeFunc));
                }
                RowModel.AddRange(newRowModels, true);
            }
            else if (rowsNeeded < 0)
            {
                // When the new data is shorter, rows are removed from the end until the count
                // matches.
                while (RowModel.Count > maxCount)
                {
                    RowModel.RemoveAt(RowModel.Count - 1);
                }
            }
        }

        #region Column Building

        /// <summary>
        /// Build columns based on the line data. Factory like pattern, need a new one with all the row data.
        /// </summary>
        /// <param name="lineData"></param>
        private void BuildColumns(IEnumerable<SciLineData> lineData)
        {
            // track index in line data
            int curIndex = _metaData.Count;

            // With the X axis collapsed, only the first series gets an X column and later series
            // show Y only.
            bool hasX = true;

            List<DataGridColumn> newColumns = new List<DataGridColumn>();

            // The ordinate column goes straight into the collection, so it is always display index
            // 0, ahead of the meta data and series columns added below. Both are added only once.
            if (ColumnCollection.Count == 0)
            {
                ColumnCollection.Add(ChartColumnFactory.BuildNumberColumn());

                newColumns.AddRange(ChartColumnFactory.BuildColumns(_metaData, this));
            }

            foreach (SciLineData data in lineData)
            {
                // curIndex starts after the meta data entries, and that offset is the index the
                // series columns' converters bind with.
                var newLineColumns = ChartColumnFactory.BuildColumns(data, curIndex, hasX, ReadOnly, this, !CollapseXAxis);

                // if not the first one we are done with X columns
                if (CollapseXAxis)
                    hasX = false;
                newColumns.AddRange(newLineColumns);
                curIndex++;
            }

            (ColumnCollection as CustomObservableCollection<DataGridColumn>)?.AddRange(newColumns, true);
        }

        #endregion

        #endregion

        #region Selected Cell Changed

        /// <summary>
        /// When the selected cells change in the table this event is called. We use it to then update
        /// the selected indices in the line data and then have other parts of the model update.
        /// </summary>
        private void Grid_SelectedCellsChanged(object sender, SelectedCellsChangedEventArgs e)
        {
            // stop if we're selecting rows
            if (_selectingRows)
            {
                return;
            }
            // Collect the indexes of selected rows by line data
            Dictionary<int, List<int>> selectedIndices = new Dictionary<int, List<int>>();
            for (int i = 0; i < _lineData.Count; i++)
            {
                selectedIndices.Add(i, new List<int>());
            }

            foreach (DataGridCellInfo dataGridCellInfo in Table.SelectedCells)
            {
                if (dataGridCellInfo.Item is Row2DViewModel viewModel)
                {
                    // The series index comes from ConvertDisplayIndexToLineDataIndex; cells whose
                    // result falls outside the series list are dropped.
                    int index = ConvertDisplayIndexToLineDataIndex(dataGridCellInfo.Column.DisplayIndex);
                    if (index >= 0 && index < _lineData.Count)
                    {
                        selectedIndices.TryGetValue(index, out var indexes);
                        if (indexes == null)
                        {
                            indexes = new List<int>();
                            selectedIndices.Add(index, indexes);
                        }
                        indexes.Add(viewModel.RowIndex);
                    }
                }
            }

            // Suppresses the echo that comes back through LinePropertyChanged while these
            // assignments are made.
            _ignoreUpdatedIndex = true;
            foreach (int lineDataIndex in selectedIndices.Keys)
            {
                List<int> indices = selectedIndices[lineDataIndex];
                _lineData[lineDataIndex].SelectedIndices = indices.ToArray();
            }
            _ignoreUpdatedIndex = false;
        }

        #endregion

        #region Index Conversions

        /// <summary>
        /// Convert a line data index to the display index location(s). This doesn't take into account header selection.
        /// </summary>
        /// <param name="lineDataIndex"></param>
        /// <returns></returns>
        private int[] ConvertLineDataIndexToDisplayIndex(int lineDataIndex)
        {
            int[] returnArray = null;
            if (lineDataIndex < _lineData.Count && lineDataIndex >= 0)
            {
                SciLineData lineData = _lineData[lineDataIndex];

                // default only X and Y
                returnArray = new int[lineData.HasZAxis ? 3 : 2];

                int yIndex = 0;
                // by default X index is the same
                int xIndex = 0;
                int index = 0;

                // for layout want 1 not 0 if x collapsed
                if (CollapseXAxis)
                {
                    // When the X axis is collapsed every series shares the X column right after
                    // the ordinate and meta data columns.
                    xIndex = 1 + _metaData.Count;
                }

                foreach (DataGridColumn columns in ColumnCollection)
                {
                    // Columns are found by matching header text of series name, newline, axis
                    // name with units; when no header matches, the index stays at its default of 0.
                    if (!CollapseXAxis &&
                        columns.Header.ToString().Equals(lineData.SeriesName + Environment.NewLine + lineData.GetAxisNameWithUnits(Axis.X)))
                    {
                        xIndex = index;
                    }
                    else if (columns.Header.ToString().Equals(lineData.SeriesName + Environment.NewLine + lineData.GetAxisNameWithUnits(Axis.Y)))
                    {
                        yIndex = index;
                    }
                    index++;
                }

                // only set actual values
                returnArray[0] = xIndex;
                returnArray[1] = yIndex;
                if (lineData.HasZAxis)
                {
                    returnArray[2] = yIndex;
                }
            }
            return returnArray;
        }

        /// <summary>
        /// Gets the line data index based on the normal collapsing logic. This requires the display index not change.
        /// </summary>
        /// <param name="displayIndex"></param>
        /// <returns></returns>
        private int ConvertDisplayIndexToLineDataIndex(int displayIndex)
        {
            // Finds the shown series whose columns include the display index; a column belonging
            // to no shown series gives -1.
            int i = -1;
            for (int j = 0; j < _lineData.Count; j++)
            {
                int[] displayIndices = ConvertLineDataIndexToDisplayIndex(j);
                if (_lineData[j].ShowInTable == true && displayIndices != null && displayIndices.Contains(displayIndex))
                {
                    i = j;
                    break;
                }
            }

            return i;
        }

        #endregion

        /// <summary>
        /// Used to say that we stopped editing a cell. This allows us to grab the information for the
        /// undo stack.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Table_CellEditEnding(object sender, DataGridCellEditEndingEventArgs e)
        {
            // Stores the row being edited so the EditedRow2DViewProvider implementation can hand
            // it to the undo stack.
            EditedRow2DViewModel = e.Row.Item as Row2DViewModel;
        }

        #region Clipboard

        /// <summary>
        /// Copy the text of this table with the headers for each column
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void CopyAllValuesAndHeader(object sender, ExecutedRoutedEventArgs e)
        {
            string headerText = GetHeaderText();
            string tableText = GetTableValueText();

            try
            {
                // If the clipboard call throws, the exception is caught and written to the error
                // console, so a failed copy only leaves a message there.
                Clipboard.SetDataObject(headerText + Environment.NewLine + tableText);
            }
            catch (Exception exception)
            {
                Console.Error.WriteLine("Unable to copy clipboard data.");
                Console.Error.WriteLine(exception.Message);
                Console.Error.WriteLine(exception.StackTrace);
            }
        }

        /// <summary>
        /// REturn the text for all the values in the table.
        /// </summary>
        /// <returns></returns>
        private string GetTableValueText()
        {
            StringBuilder bodyBuilder = new StringBuilder();

            for (int i = 0; i < RowModel.Count; i++)
            {
                var row = RowModel[i];
                bodyBuilder.Append(row.GetValuesAsText(CollapseXAxis));
                // No newline is added after the last row.
                if (i < RowModel.Count - 1)
                    bodyBuilder.AppendLine();
            }
            return bodyBuilder.ToString();
        }

        /// <summary>
        /// Return the text for the header, which is just the col headers of the table.
        /// </summary>
        /// <returns></returns>
        private string GetHeaderText()
        {
            StringBuilder headerBuilder = new StringBuilder();

            for (int i = 0; i < ColumnCollection.Count; i++)
            {
                DataGridColumn dataGridColumn = ColumnCollection[i];
                if (dataGridColumn.Header is string headerString)
                {
                    headerBuilder.Append(
                        headerString.Replace(Environment.NewLine, " ").Replace("\r", " ").Replace("\n", " "));
                }
                // Headers that are not strings leave an empty field, and the tab is still written
                // so the columns line up.
                if (i < ColumnCollection.Count - 1)
                {
                    headerBuilder.Append("\t");
                }
            }

            return headerBuilder.ToString();
        }

        /// <summary>
        /// Determine if it can execute the direct command to copy values with headers.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void CanExecuteCopyAllValuesAndHeader(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        #endregion
    }

    #region Column/Row Creation

    /// <summary>
    /// Static factory class to create the needed columns.
    /// </summary>
    internal static class ChartColumnFactory
    {
        /// <summary>
        /// Build a list of columns for the given meta data.
        /// </summary>
        /// <param name="metaData"></param>
        /// <param name="provider"></param>
        /// <returns></returns>
        internal static List<DataGridColumn> BuildColumns(List<IChartMetaData> metaData, EditedRow2DViewProvider provider)
        {
            List<DataGridColumn> newColumns = new List<DataGridColumn>();
            for (int i = 0; i < metaData.Count; i++)
            {
                newColumns.Add(BuildColumn(metaData[i], i, provider));
            }

            return newColumns;
        }

        /// <summary>
        /// Build columns for the line data.
        /// </summary>
        /// <param name="data"></param>
        /// <param name="index"></param>
        /// <param name="includeX"></param>
        /// <param name="isReadOnly"></param>
        /// <param name="provider"></param>
        /// <param name="includeXSeriesName"></param>
        /// <returns></returns>
        internal static List<DataGridColumn> BuildColumns(SciLineData data, int index, bool includeX, bool isReadOnly, EditedRow2DViewProvider provider, bool includeXSeriesName)
        {
            List<DataGridColumn> newColumns = new List<DataGridColumn>();


            // Series with ShowInTable not set to true, or with a negative index, get no columns at
            // all.
            if (data != null && index >= 0 && data?.ShowInTable == true)
            {
                if (includeX)
                {
                    var xColumn = BuildColumn(data, index, Axis.X, isReadOnly, provider, includeXSeriesName);
                    newColumns.Add(xColumn);
                }

                var yColumn = BuildColumn(data, index, Axis.Y, isReadOnly, provider, true);
                newColumns.Add(yColumn);

                if (data.HasZAxis)
                {
                    Console.WriteLine("Z axis is currently unsupported.");
                }
            }

            return newColumns;

        }

        /// <summary>
        /// Create a column used for the number of the row.
        /// </summary>
        /// <returns></returns>
        internal static DataGridColumn BuildNumberColumn()
        {
            // Create Binding 'source' is needed but is unused in the converter so don't add it
            Binding binding = new Binding
            {
                Converter = new RowOrdinateConverter()
            };

            DataGridColumn col = new DataGridTextColumn
            {
                Header = "Ordinate",
                Binding = binding,
                IsReadOnly = true
            };

            return col;
        }

        /// <summary>
        /// Build a column to represent the given meta data at the index.
        /// </summary>
        /// <param name="data"></param>
        /// <param name="index"></param>
        /// <param name="provider"></param>
        /// <returns></returns>
        private static DataGridColumn BuildColumn(IChartMetaData data, int index, EditedRow2DViewProvider provider)
        {
            // Meta data columns are always read-only and bind through the X axis.
            return BuildColumn(data.MetaDataTitle, true, index, Axis.X, provider);
        }

        /// <summary>
        /// Build a column using the header, the isReadOnly flag, the binding index for the line data, and the axis to bind.
        /// </summary>
        /// <param name="header"></param>
        /// <param name="isReadOnly"></param>
        /// <param name="index"></param>
        /// <param name="axis"></param>
        /// <param name="provider"></param>
        /// <returns></returns>
        private static DataGridColumn BuildColumn(object header, bool isReadOnly, int index, Axis axis, EditedRow2DViewProvider provider)
        {
            // Create Binding 'source' is needed but is unused in the converter so don't add it
            Binding binding = new Binding(".")
            {
                Converter = new LineDataValueConverter(index, axis, provider),
                Mode = BindingMode.TwoWay
            };
            var style = new Style(typeof(DataGridColumnHeader));
            style.Setters.Add(new Setter(Control.HorizontalContentAlignmentProperty, HorizontalAlignment.Center));
            style.Setters.Add(new Setter(TextBlock.TextAlignmentProperty, TextAlignment.Center));

            DataGridColumn col = new DataGridTextColumn
            {
                Header = header,
                Binding = binding,
                IsReadOnly = isReadOnly,
                HeaderStyle = style
            };

            return col;
        }

        /// <summary>
        /// Build a column for the given line data and the given axis including the series name if flag is true.
        /// </summary>
        /// <param name="data"></param>
        /// <param name="index"></param>
        /// <param name="axis"></param>
        /// <param name="isReadOnly"></param>
        /// <param name="provider"></param>
        /// <param name="includeSeriesName"></param>
        /// <returns></returns>
        private static DataGridColumn BuildColumn(SciLineData data, int index, Axis axis, bool isReadOnly,
            EditedRow2DViewProvider provider, bool includeSeriesName)
        {
            // For example, with the series name included the header is the series name, a newline,
            // then the axis name with units.
            return BuildColumn((includeSeriesName
                                   ? data.SeriesName + Environment.NewLine
                                   : "") +
                               data.GetAxisNameWithUnits(axis),
                               isReadOnly,
                               index,
                               axis,
                               provider);
        }
    }

    #endregion
}
