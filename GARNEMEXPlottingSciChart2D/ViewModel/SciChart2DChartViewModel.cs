/*
 * Keeps a SciChart 2D chart's renderable series, legend entries, axes and annotation view models
 * in step with the line data and annotation data it holds. Line data changes arrive through the
 * overridden LineDataAdded, LineDataRemoved, LineDataUpdated and LineDataReset methods. These
 * build or drop one view model per item and append or remove its series and legend entry alongside
 * it, so _lineDataViewModels, RenderableSeries and LegendViewModel keep one shared order that
 * later index lookups depend on. Annotation and axis collection changes are handed to
 * RunOnDispatcher and then switched on the change action. Property changes from line view models
 * are routed to axis updates, to replacing a series in place, or to the public
 * LineDataViewModelUpdatedEvent.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using GARNEMEX.CS.Collections;
using GARNEMEX.CS.ViewModels;
using GARNEMEX.Plotting.Core;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.Core.ViewModel;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using GARNEMEX.Plotting.SciChart2D.DataModel.HeatMap;
using GARNEMEX.Plotting.SciChart2D.ViewModel.LineData;
using NLog;
using SciChart.Charting.Model.ChartSeries;
using SciChart.Charting.Model.DataSeries;
using SciChart.Core.Extensions;
using SciChartAxisViewModelUtilities = GARNEMEX.Plotting.SciChart2D.Charts.Sci.SciChartAxisViewModelUtilities;


namespace GARNEMEX.Plotting.SciChart2D.ViewModel
{
    /// <summary>
    /// A Data to represent a SciChart2D Chart in 2-Dimensional space
    /// </summary>
    public class SciChart2DChartViewModel : ChartViewModel
    {
        /// <summary>
        /// Starts true and raises a change notification through IsVisualXcelleratorEnabled.
        /// </summary>
        private bool _visualXcelleratorEnabled = true;
        private Style _selectedLineStyle;
        /// <summary>
        /// One view model per displayed line or heat map, in the same order as RenderableSeries and
        /// the LegendViewModel entries they add.
        /// </summary>
        private readonly List<AbstractLineDataViewModel<IDataSeries, IRenderableSeriesViewModel>> _lineDataViewModels =
            new List<AbstractLineDataViewModel<IDataSeries, IRenderableSeriesViewModel>>();
        /// <summary>
        /// Annotation data whose PropertyChanged is currently hooked, so that Reset can unhook
        /// exactly these even after AnnotationData has already been cleared.
        /// </summary>
        private readonly List<AbstractAnnotationData<IAnnotationViewModel>> _subscribedAnnotationData =
            new List<AbstractAnnotationData<IAnnotationViewModel>>();

        /// <summary>
        /// Returns a fresh copy on every call, so callers can loop over it or change it without
        /// touching the internal list.
        /// </summary>
        internal List<AbstractLineDataViewModel<IDataSeries, IRenderableSeriesViewModel>> LineDataViewModels =>
            new List<AbstractLineDataViewModel<IDataSeries, IRenderableSeriesViewModel>>(_lineDataViewModels);

        /// <summary>
        /// Raised for any line view model property change that is not about the render series or
        /// axis name or alignment, including the synthetic XData notices sent after adds and
        /// removes.
        /// </summary>
        public event PropertyChangedEventHandler LineDataViewModelUpdatedEvent;
        /// <summary>
        /// Raised after an annotation datum has been refreshed in response to one of its own
        /// property changes.
        /// </summary>
        public event PropertyChangedEventHandler AnnotationViewModelUpdatedEvent;

        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();


        /// <summary>
        /// Default ctor
        /// </summary>
        internal SciChart2DChartViewModel() : this("Default_chartId") { }

        /// <summary>
        /// Ctor including a chartId
        /// </summary>
        /// <param name="chartId"></param>
        public SciChart2DChartViewModel(string chartId) : this(-1, -1, chartId) { }


        /// <summary>
        /// Ctor specifying chart row and column in grid, and a chartId
        /// </summary>
        /// <param name="chartRow">chart row</param>
        /// <param name="chartColumn">chart column</param>
        /// <param name="chartId">chartId</param>
        public SciChart2DChartViewModel(int chartRow, int chartColumn, string chartId) : base(chartRow, chartColumn, chartId)
        {
            // Add CollectionChanged event handlers
            AnnotationData.CollectionChanged += AnnotationDataCollectionChanged;
            ((SciChartAxisViewModel)AxisViewModel).XAxisViewModels.CollectionChanged += XAxisViewModelsChanged;
            ((SciChartAxisViewModel)AxisViewModel).YAxisViewModels.CollectionChanged += YAxisViewModelsChanged;
        }

        /// <summary>
        /// Copy constructor
        /// </summary>
        /// <param name="original"></param>
        public SciChart2DChartViewModel(SciChart2DChartViewModel original) : base(original)
        {
            // Add CollectionChanged event handlers
            AnnotationData.CollectionChanged += AnnotationDataCollectionChanged;
            ((SciChartAxisViewModel)AxisViewModel).XAxisViewModels.CollectionChanged += XAxisViewModelsChanged;
            ((SciChartAxisViewModel)AxisViewModel).YAxisViewModels.CollectionChanged += YAxisViewModelsChanged;
            // Only the reference to the style is copied, so both charts share the same Style
            // instance.
            _selectedLineStyle = original._selectedLineStyle;
        }
        #region event handlers
        private void XAxisViewModelsChanged(object sender, NotifyCollectionChangedEventArgs args)
        {
            // The lambda captures args and the axis kind so the shared switch can run later
            // through RunOnDispatcher.
            RunOnDispatcher(() => AxisCollectionChanged(args, Axis.X));
        }

        private void YAxisViewModelsChanged(object sender, NotifyCollectionChangedEventArgs args)
        {
            RunOnDispatcher(() => AxisCollectionChanged(args, Axis.Y));
        }

        /// <summary>
        /// Replace adds the new axes before removing the old ones; Move actions match no case and
        /// are ignored.
        /// </summary>
        private void AxisCollectionChanged(NotifyCollectionChangedEventArgs args, Axis axis)
        {
            switch (args.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    AxesAdded(args.NewItems.OfType<IAxisViewModel>(), axis);
                    break;
                case NotifyCollectionChangedAction.Remove:
                    AxesRemoved(args.OldItems.OfType<IAxisViewModel>(), axis);
                    break;
                case NotifyCollectionChangedAction.Replace:
                    AxesAdded(args.NewItems.OfType<IAxisViewModel>(), axis);
                    AxesRemoved(args.OldItems.OfType<IAxisViewModel>(), axis);
                    break;
                case NotifyCollectionChangedAction.Reset:
                    AxesReset(axis);
                    break;
            }
        }

        /// <summary>
        /// Hook for subclasses; here it only writes a trace log.
        /// </summary>
        protected virtual void AxesAdded(IEnumerable<IAxisViewModel> newViewModels, Axis axis)
        {
            Logger.Log(LogLevel.Trace, "Axes Added called");
        }

        /// <summary>
        /// Receives the removed items (OldItems), despite the parameter name; here it only writes a
        /// trace log.
        /// </summary>
        protected virtual void AxesRemoved(IEnumerable<IAxisViewModel> newViewModels, Axis axis)
        {
            Logger.Log(LogLevel.Trace, "Axes Removed called");
        }

        /// <summary>
        /// Reset gives no item lists, so this hook receives only the axis kind.
        /// </summary>
        protected virtual void AxesReset(Axis axis)
        {
            Logger.Log(LogLevel.Trace, "Axes Reset called");
        }

        private void AnnotationDataCollectionChanged(object sender, NotifyCollectionChangedEventArgs args)
        {
            // Forwards to the overload below through RunOnDispatcher, capturing the event args.
            RunOnDispatcher(() => AnnotationDataCollectionChanged(args));
        }

        private void AnnotationDataCollectionChanged(NotifyCollectionChangedEventArgs args)
        {
            switch (args.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    AnnotationDataAdded(args.NewItems.OfType<IAnnotationData>());
                    break;
                case NotifyCollectionChangedAction.Remove:
                    AnnotationDataRemoved(args.OldItems.OfType<IAnnotationData>());
                    break;
                case NotifyCollectionChangedAction.Replace:
                    AnnotationDataAdded(args.NewItems.OfType<IAnnotationData>());
                    AnnotationDataRemoved(args.OldItems.OfType<IAnnotationData>());
                    break;
                // On Reset, every previously subscribed item is unsubscribed and each current item
                // is then subscribed, so each ends with one handler and one annotation.
                case NotifyCollectionChangedAction.Reset:
                    // ToList takes a snapshot because AnnotationDataRemoved removes from
                    // _subscribedAnnotationData; enumerating the live list would throw on
                    // modification.
                    AnnotationDataRemoved(_subscribedAnnotationData.ToList());
                    AnnotationDataAdded(AnnotationData);
                    break;
            }
        }

        /// <summary>
        /// Handles only items of type AbstractAnnotationData&lt;IAnnotationViewModel&gt; and skips
        /// other IAnnotationData silently. A datum added twice gets two handlers and two entries in
        /// _subscribedAnnotationData.
        /// </summary>
        private void AnnotationDataAdded(IEnumerable<IAnnotationData> annotationData)
        {
            foreach (var annotationDatum in annotationData.OfType<AbstractAnnotationData<IAnnotationViewModel>>())
            {
                var annotation = annotationDatum.Annotation;
                Annotations.Add(annotation);
                annotationDatum.PropertyChanged += AnnotationUpdated;
                _subscribedAnnotationData.Add(annotationDatum);
            }
        }
        /// <summary>
        /// Each pass detaches one handler and removes the first matching list entry, so it undoes
        /// one add.
        /// </summary>
        private void AnnotationDataRemoved(IEnumerable<IAnnotationData> annotationData)
        {
            foreach (var annotationDatum in annotationData.OfType<AbstractAnnotationData<IAnnotationViewModel>>())
            {
                var annotation = annotationDatum.Annotation;
                Annotations.Remove(annotation);
                annotationDatum.PropertyChanged -= AnnotationUpdated;
                _subscribedAnnotationData.Remove(annotationDatum);
            }
        }

        /// <summary>
        /// Refreshes the datum before raising the event, so listeners see the updated annotation.
        /// </summary>
        private void AnnotationUpdated(object sender, PropertyChangedEventArgs args)
        {
            if (sender is AbstractAnnotationData<IAnnotationViewModel> data)
            {
                data.Refresh();
                AnnotationViewModelUpdatedEvent?.Invoke(sender, args);
            }
        }
        #endregion

        #region Properties
        /// <summary>
        /// Raises a notification on every set, even when the value is unchanged.
        /// </summary>
        public Style SelectedLineStyle
        {
            get => _selectedLineStyle;
            set
            {
                _selectedLineStyle = value;
                NotifyPropertyChanged(nameof(SelectedLineStyle));
            }
        }

        public bool IsVisualXcelleratorEnabled
        {
            get => _visualXcelleratorEnabled;
            set
            {
                _visualXcelleratorEnabled = value;
                NotifyPropertyChanged(nameof(IsVisualXcelleratorEnabled));
            }
        }
        #endregion
        /// <summary>
        /// The property initializer runs before the base constructor, so it always supplies a
        /// SciChartAxisViewModel, and the casts in the constructors rely on that.
        /// </summary>
        public override ChartAxisViewModel AxisViewModel { get; } = new SciChartAxisViewModel();

        /// <summary>
        /// Positions match _lineDataViewModels, because ReconcileRenderSeries replaces series by
        /// index.
        /// </summary>
        public CustomObservableCollection<IRenderableSeriesViewModel> RenderableSeries { get; } =
            new CustomObservableCollection<IRenderableSeriesViewModel>();

        public SciChart.Charting.ChartModifiers.ModifierGroup ModifierGroup { get; } = new SciChart.Charting.ChartModifiers.ModifierGroup();

        /// <summary>
        /// Derived output: filled and emptied only by the AnnotationData handlers, one annotation
        /// per subscribed datum.
        /// </summary>
        public CustomObservableCollection<IAnnotationViewModel> Annotations { get; } =
            new CustomObservableCollection<IAnnotationViewModel>();
        /// <summary>
        /// Input collection; its CollectionChanged drives Annotations and the subscriptions.
        /// </summary>
        public CustomObservableCollection<IAnnotationData> AnnotationData { get; } =
            new CustomObservableCollection<IAnnotationData>();

        /// <summary>
        /// Compares LineData with the existing view models and applies the difference. For example,
        /// with LineData {A, B} and view models for {B, C}, A is passed to LineDataAdded and C to
        /// LineDataRemoved. Adds run before removes.
        /// </summary>
        protected override void LineDataReset()
        {
            var newLineData = new List<ILineData>();
            var oldLineData = new List<ILineData>();

            //Clean current new or modified line data
            foreach (var line in LineData)
            {
                AbstractLineDataViewModel<IDataSeries, IRenderableSeriesViewModel> vm = null;
                // Matches by reference (==), so an equal but separate object counts as having no
                // view model.
                foreach (var existingVM in LineDataViewModels)
                {
                    if (existingVM.LineData == line)
                    {
                        vm = existingVM;
                        break;
                    }
                }

                // A line with no view model is collected into oldLineData, which is later passed
                // to LineDataAdded.
                if (vm == null)
                {
                    // It's not an existing view model, must be a new one
                    oldLineData.Add(line);
                }

            }

            // Any line data that is part of LineDataViewModels but not LineData
            // Then add its LineData to the newLineData list
            foreach (var vm in LineDataViewModels)
            {
                // Contains uses Equals, unlike the reference match above.
                if (!LineData.Contains(vm.LineData))
                {
                    newLineData.Add(vm.LineData);
                }
            }

            // Each call is skipped when its list is empty, so a reset with no difference touches
            // nothing.
            if (!oldLineData.IsEmpty())
            {
                LineDataAdded(oldLineData);
            }

            if (!newLineData.IsEmpty())
            {
                LineDataRemoved(newLineData);
            }
        }
        
        /// <summary>
        /// Swaps in new data for existing view models, matched by SeriesName. Only the first view
        /// model with that name is updated.
        /// </summary>
        protected override void LineDataUpdated(IEnumerable<ILineData> newLineData, IEnumerable<ILineData> oldLineData)
        {
            foreach (var lineData in newLineData)
            {
                var indexOfViewModel = 0;

                foreach (var viewModel in _lineDataViewModels)
                {
                    // For example, with series "P" and "Q", data named "Q" stops the loop at 1;
                    // data named "R" runs it to 2, which equals Count.
                    if (viewModel.LineData.SeriesName == lineData.SeriesName)
                    {
                        break;
                    }   
                    indexOfViewModel++;
                }

                // Rejects the not-found case, where the index equals Count, so unknown series
                // names are ignored rather than added.
                if (indexOfViewModel >= 0 && indexOfViewModel < _lineDataViewModels.Count)
                {
                    _lineDataViewModels[indexOfViewModel].LineData = lineData;
                    // Relies on LegendViewModel having the same order as _lineDataViewModels, so
                    // both lists share the index.
                    this.LegendViewModel[indexOfViewModel] = _lineDataViewModels[indexOfViewModel].LegendViewModel;
                    
                    //Update Actions on View Models
                    ViewModelOnPropertyChanged(_lineDataViewModels[indexOfViewModel],
                        new PropertyChangedEventArgs(nameof(SciLineData2D<double, double>.XData)));
                }
            }

            ((SciChartAxisViewModel)AxisViewModel).RemoveUnusedAxisVMs(LineData);
        }

        /// <summary>
        /// Each item removes at most one view model, the first whose LineData is equal.
        /// </summary>
        protected override void LineDataRemoved(IEnumerable<ILineData> lineDataToRemove)
        {
            // Matches are collected here and removed after the loops, because removing from
            // _lineDataViewModels while enumerating it would throw.
            var viewModelToRemove = new List<AbstractLineDataViewModel<IDataSeries, IRenderableSeriesViewModel>>();
            foreach (var lineData in lineDataToRemove)
            {
                foreach (var viewModel in _lineDataViewModels)
                {
                    if (Equals(viewModel.LineData, lineData))
                    {
                        RenderableSeries.Remove(viewModel.RenderSeries);
                        viewModelToRemove.Add(viewModel);
                        
                        LegendViewModel.Remove(viewModel.LegendViewModel);
                        
                        // The handler is detached first so the removed view model stops reaching
                        // this chart; the synthetic call below is direct and still gets through.
                        PropertyChangedEventManager.RemoveHandler(viewModel, ViewModelOnPropertyChanged, string.Empty);
                        // XData matches no special case, so this goes to the default case and
                        // raises LineDataViewModelUpdatedEvent.
                        ViewModelOnPropertyChanged(viewModel,
                            new PropertyChangedEventArgs(nameof(SciLineData2D<double, double>.XData)));
                        break;
                    }
                }
            }

            // RenderableSeries and LegendViewModel were already trimmed in the loop, so the three
            // lists keep their shared order.
            _lineDataViewModels.RemoveAll(viewModelToRemove.Contains);
            ((SciChartAxisViewModel)AxisViewModel).RemoveUnusedAxisVMs(LineData);

            // May collapse the legend if heat map data is still present.
            ReconcileLegendVisibility();
        }

        /// <summary>
        /// Builds a view model by data type. SciLineData is checked first, so data that is both
        /// types gets a SciLineDataViewModel.
        /// </summary>
        protected override void LineDataAdded(IEnumerable<ILineData> lineDataToAdd)
        {
            foreach (var data in lineDataToAdd)
            {
                LineDataViewModel vm = null;
                if (data is SciLineData sci)
                {
                    vm = new SciLineDataViewModel(sci);
                }
                else if (data is IHeatMapData hm)
                {
                    vm = new HeatMapDataViewModel(hm);
                }

                // Data of neither type is skipped entirely and gets no series, legend entry or
                // axes.
                if (vm == null) continue;
                // All three appends happen together so the lists stay index-aligned.
                LegendViewModel.Add(vm.LegendViewModel);
                _lineDataViewModels.Add(vm);
                RenderableSeries.Add(vm.RenderSeries);

                SciChartAxisViewModelUtilities.AddAxesIfNeeded(data, this);

                // PropertyChangedEventManager is WPF's weak event manager; an empty property name
                // subscribes to all property changes.
                PropertyChangedEventManager.AddHandler(vm, ViewModelOnPropertyChanged, string.Empty);
                // Goes to the default case, so subscribers learn of the new series.
                ViewModelOnPropertyChanged(vm,
                    new PropertyChangedEventArgs(nameof(SciLineData2D<double, double>.XData)));
            }

            ReconcileLegendVisibility();
        }

        private void ViewModelOnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            var viewModel = sender as LineDataViewModel;
            switch (e.PropertyName)
            {
                case nameof(LineDataViewModel.RenderSeries):
                    ReconcileRenderSeries(sender as LineDataViewModel);
                    break;
                case nameof(SciLineData.XAxisName):
                case nameof(SciLineData.XAxisAlignment):
                    // Returns without an axis update when the sender is not a LineDataViewModel.
                    if (viewModel == null) return;
                    // Passes null as the line data when it is not SciLineData.
                    SciChartAxisViewModelUtilities.UpdateAxis(viewModel.LineData as SciLineData, this, Axis.X);
                    break;
                case nameof(SciLineData.YAxisName):
                case nameof(SciLineData.YAxisAlignment):
                    if (viewModel == null) return;
                    SciChartAxisViewModelUtilities.UpdateAxis(viewModel.LineData as SciLineData, this, Axis.Y);
                    break;
                default:
                    LineDataViewModelUpdatedEvent?.Invoke(sender, e);
                    break;
            }
        }

        /// <summary>
        /// Only ever collapses the legend; it never sets it back to visible.
        /// </summary>
        private void ReconcileLegendVisibility()
        {
            if (HasHeatMapData())
            {
                LegendVisibility = Visibility.Collapsed;
            }
        }

        /// <summary>
        /// Stops at the first IHeatMapData found; empty LineData returns false.
        /// </summary>
        private bool HasHeatMapData()
        {
            var foundHeatMap = false;
            foreach (var lineDatum in LineData)
            {
                if (lineDatum is IHeatMapData)
                {
                    foundHeatMap = true;
                    break;
                }
            }

            return foundHeatMap;
        }


        /// <summary>
        /// Swaps the series at the view model's own index. This keeps the position in
        /// RenderableSeries, which matches _lineDataViewModels because adds and removes update both
        /// lists together.
        /// </summary>
        private void ReconcileRenderSeries(LineDataViewModel data)
        {
            var indexOfViewModel = LineDataViewModels.IndexOf(data);
            RenderableSeries.RemoveAt(indexOfViewModel);
            RenderableSeries.Insert(indexOfViewModel, data.RenderSeries);
        }
    }
}
