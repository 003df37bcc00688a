/*
 * Base view model for one chart placed in a grid by row, column and id, holding its line data,
 * metadata and legend entries plus title, legend and mouse position display settings. The
 * constructor subscribes to the line data and metadata collections, and each change event goes
 * through RunOnDispatcher so the handlers run on the UI dispatcher thread. Line data changes are
 * split by action into abstract Added, Removed, Updated and Reset hooks that derived charts
 * implement. Metadata changes go to virtual hooks that only trace by default. IsValid reports
 * whether the chart has a grid position and a non-blank id.
 */
using System;
using System.Collections;
using System.Linq;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Windows;
using GARNEMEX.CS.Collections;
using GARNEMEX.CS.ViewModels;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.Core.DataModel.MetaData;
using System.Windows.Threading;
using System.Diagnostics;

namespace GARNEMEX.Plotting.Core.ViewModel
{
    public abstract class ChartViewModel : BaseViewModel
    {
        private static readonly NLog.Logger Logger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Row and column use -1 to mean no grid position was assigned; IsRowOrColumnIndexInvalid
        /// tests against these values.
        /// </summary>
        protected const string DEFAULT_CHART_ID = "Default_chartId";
        protected const int INVALID_ROW = -1;
        protected const int INVALID_COLUMN = -1;

        /// <summary>
        /// No initializer, so the legend starts with the enum's default member, Visible.
        /// </summary>
        private Visibility _legendVisibility;
        private int _legendTextFontSize = 30;
        private Visibility _mousePositionVisibility = Visibility.Hidden;
        private string _mousePosition = "";
        private string _chartTitle;

        /// <summary>
        /// ChartRow and ChartColumn are get-only, so a chart made with only an id keeps -1 for
        /// both, and IsValid always returns false for it.
        /// </summary>
        protected ChartViewModel(string chartId) : this(INVALID_ROW, INVALID_COLUMN, chartId)
        {
            //base constructor with default value
        }

        protected ChartViewModel(int chartRow, int chartColumn, string chartId)
        {
            ChartId = chartId;
            ChartRow = chartRow;
            ChartColumn = chartColumn;

            // The collections come from property initializers, which run before this body. Every
            // constructor reaches this one, so both collections are watched from construction on.
            LineData.CollectionChanged += LineDataCollectionChanged;
            MetaData.CollectionChanged += MetaDataCollectionChanged;
        }

        protected ChartViewModel(ChartViewModel original) : this(original.ChartRow, original.ChartColumn, original.ChartId)
        {
            // The chained constructor has already subscribed the handlers, so any change events
            // AddRange raises reach the abstract hooks, possibly before the derived constructor
            // body has run.
            LineData.AddRange(original.LineData, true);
            MetaData.AddRange(original.MetaData, true);
            // The title is written to the field directly, so no notification is raised for it; the
            // other settings go through their setters.
            _chartTitle = original._chartTitle;
            MousePositionVisibility = original.MousePositionVisibility;
            LegendVisibility = original.LegendVisibility;
            LegendTextFontSize = original.LegendTextFontSize;
        }

        #region Abstract Methods

        public abstract ChartAxisViewModel AxisViewModel { get; }

        #endregion

        #region Properties

        public CustomObservableCollection<ILineData> LineData { get; } = new CustomObservableCollection<ILineData>();

        public CustomObservableCollection<IChartMetaData> MetaData { get; } = new CustomObservableCollection<IChartMetaData>();

        /// <summary>
        /// Nothing subscribes to this collection here, so changes to it reach none of the hooks
        /// below.
        /// </summary>
        public CustomObservableCollection<LegendViewModel> LegendViewModel { get; } = new CustomObservableCollection<LegendViewModel>();

        public int ChartRow { get; }

        public int ChartColumn { get; }

        public string ChartId { get; }

        /// <summary>
        /// Unlike LegendTextFontSize, this setter and the other display setters below raise a
        /// notification on every assignment, even when the value is unchanged.
        /// </summary>
        public string MousePosition
        {
            get => _mousePosition;
            set
            {
                _mousePosition = value;
                NotifyPropertyChanged();
            }
        }


        public Visibility MousePositionVisibility
        {
            get => _mousePositionVisibility;
            set
            {
                _mousePositionVisibility = value;
                NotifyPropertyChanged();
            }
        }


        public string ChartTitle
        {
            get => _chartTitle;
            set
            {
                _chartTitle = value;
                NotifyPropertyChanged();
            }
        }


        public Visibility LegendVisibility
        {
            get => _legendVisibility;
            set
            {
                _legendVisibility = value;
                NotifyPropertyChanged();
            }
        }


        public int LegendTextFontSize
        {
            get => _legendTextFontSize;
            set
            {
                if(_legendTextFontSize == value)
                    return;

                _legendTextFontSize = value;
                NotifyPropertyChanged();
            }
        }

        #endregion

        #region Events

        #region Abstract Event Handlers

        protected abstract void LineDataUpdated(IEnumerable<ILineData> newLineData, IEnumerable<ILineData> oldLineData);
        protected abstract void LineDataReset();
        protected abstract void LineDataRemoved(IEnumerable<ILineData> lineDataToRemove);
        protected abstract void LineDataAdded(IEnumerable<ILineData> lineDataToAdd);

        #endregion

        private void MetaDataCollectionChanged(object sender, NotifyCollectionChangedEventArgs args)
        {
            RunOnDispatcher(() => MetaDataCollectionChanged(args));
        }

        private void LineDataCollectionChanged(object sender, NotifyCollectionChangedEventArgs args)
        {
            RunOnDispatcher(() => LineDataCollectionChanged(args));
        }

        /// <summary>
        /// Checks if this thread is the dispatcher thread. If not it runs a new task on the dispatcher
        /// </summary>
        /// <param name="callback"></param>
        protected static void RunOnDispatcher(Action callback)
        {
            // With no WPF application, it falls back to the calling thread's own dispatcher, which
            // always grants access, so the callback then runs inline.
            var dispatcher = Application.Current?.Dispatcher ?? Dispatcher.CurrentDispatcher;
            if (dispatcher.CheckAccess())
            {
                callback();
            }
            else
            {
                // InvokeAsync queues the callback and returns at once, so the event raiser does
                // not wait for the hook to finish.
                dispatcher.InvokeAsync(callback);
            }
        }

        private void LineDataCollectionChanged(NotifyCollectionChangedEventArgs args)
        {
            // Move matches no case and is ignored for line data. OfType drops any item that is not
            // an ILineData, including nulls.
            switch (args.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    LineDataAdded(args.NewItems.OfType<ILineData>());
                    break;
                case NotifyCollectionChangedAction.Remove:
                    LineDataRemoved(args.OldItems.OfType<ILineData>());
                    break;
                case NotifyCollectionChangedAction.Replace:
                    LineDataUpdated(args.NewItems.OfType<ILineData>(), args.OldItems.OfType<ILineData>());
                    break;
                case NotifyCollectionChangedAction.Reset:
                    LineDataReset();
                    break;
            }
        }


        private void MetaDataCollectionChanged(NotifyCollectionChangedEventArgs args)
        {
            // Metadata items are passed as the raw IList without filtering, Replace passes only
            // the new items, and Move falls to the default branch, where it is only traced.
            switch (args.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    MetaDataAdded(args.NewItems);
                    break;
                case NotifyCollectionChangedAction.Remove:
                    MetaDataRemoved(args.OldItems);
                    break;
                case NotifyCollectionChangedAction.Replace:
                    MetaDataUpdated(args.NewItems);
                    break;
                case NotifyCollectionChangedAction.Reset:
                    MetaDataReset();
                    break;
                default:
                    Logger.Trace("Meta data action performed {action}", args.Action);
                    break;
            }
        }

        #region Virtual Event Handlers

        /// <summary>
        /// These default implementations only write a trace message; derived classes override them
        /// to react to metadata changes.
        /// </summary>
        protected virtual void MetaDataAdded(IList metaDataToAdd)
        {
            Logger.Trace("MetaDataAdded called");
        }
        protected virtual void MetaDataRemoved(IList metaDataToRemove)
        {
            Logger.Trace("MetaDataRemoved called");
        }
        protected virtual void MetaDataReset()
        {
            Logger.Trace("MetaDataReset called");
        }

        protected virtual void MetaDataUpdated(IList metaDataToUpdate)
        {
            Logger.Trace("MetaDataUpdate called");
        }

        #endregion

        #endregion

        /// <summary>
        /// Example: a chart with row 0, column 2 and id "A" is valid, while an id of "  " or a row
        /// of -1 makes it invalid.
        /// </summary>
        public bool IsValid()
        {
            var hasBeenAssignedIndexes = !IsRowOrColumnIndexInvalid();
            var hasValidId             =  !string.IsNullOrWhiteSpace(ChartId);

            return hasBeenAssignedIndexes && hasValidId;
        }

        /// <summary>
        /// True when either index is still -1; other negative values pass this test.
        /// </summary>
        public bool IsRowOrColumnIndexInvalid()
        {
            return ChartRow == INVALID_ROW || ChartColumn == INVALID_COLUMN;
        }
    }
}
