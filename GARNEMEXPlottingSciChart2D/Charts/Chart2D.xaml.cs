using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using GARNEMEX.Plotting.Core;
using GARNEMEX.Plotting.Core.Charts;
using GARNEMEX.Plotting.Core.Charts.ChartAxis;
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.Core.DataModel.MetaData;
using GARNEMEX.Plotting.Core.ViewModel;
using GARNEMEX.Plotting.SciChart2D.Charts.ChartAxis;
using GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu;
using GARNEMEX.Plotting.SciChart2D.Charts.Sci;
using GARNEMEX.Plotting.SciChart2D.Charts.Sci.Modifiers;
using GARNEMEX.Plotting.SciChart2D.Charts.Saving;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using GARNEMEX.Plotting.SciChart2D.DataModel.HeatMap;
using GARNEMEX.Plotting.SciChart2D.ViewModel;
using GARNEMEX.Plotting.SciChart2D.ViewModel.LineData;
using NLog;
using SciChart.Charting;
using SciChart.Charting.ChartModifiers;
using SciChart.Charting.Model;
using SciChart.Charting.Model.ChartSeries;
using SciChart.Charting.Model.DataSeries;
using SciChart.Charting.Visuals;
using SciChart.Charting.Visuals.Axes;
using SciChart.Charting.Visuals.RenderableSeries;
using SciChart.Core;
using SciChart.Core.Framework;
using SciChart.Data.Model;
using MouseEventArgs = System.Windows.Input.MouseEventArgs;

namespace GARNEMEX.Plotting.SciChart2D.Charts
{
    /// <summary>
    /// Interaction logic for <see cref="Chart2D"/>.
    /// </summary>
    public partial class Chart2D
    {
        #region Static Fields and Constructor
        /// <summary> The Single Logger for this class. (<see cref="NLog"/>)</summary>
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Dependency Property that houses the template the SciChart2D uses to display the rollover tooltip.
        /// </summary>
        public static readonly DependencyProperty RolloverTooltipTemplateDependencyProperty =
            DependencyProperty.Register("RolloverTooltipTemplate", typeof(DataTemplate), typeof(Chart2D));

        /// <summary> The name of the shared size group used by legends.</summary>
        public const string LEGEND_SHARED_SIZE_GROUP = "LegendSharedSizeGroup";

        static Chart2D()
        {
            // Runs once per process, before any chart instance is created.
            SciChartRuntime.InitSciChart2D();
        }

        #endregion Static Constructor and Fields

        #region Instance Fields

        /// <summary> The suspender lock for this <see cref="Chart2D"/>.</summary>
        private readonly Mutex _suspenderLock = new Mutex();

        /// <summary> The zoom to extents modifier.</summary>
        private CustomZoomExtentsModifier _zoomToExtentsModifier;

        /// <summary> The zoom modifier.</summary>
        private CustomRectangleZoomModifier _zoomModifier;

        /// <summary> The bobber modifier.</summary>
        private RolloverModifier _bobberModifier;

        /// <summary> The zoom pan modifier.</summary>
        private ZoomPanModifier _zoomPanModifier;

        /// <summary> The point highlight modifier.</summary>
        private SimpleDataPointSelectionModifier _selectionModifier;

        /// <summary> The mouse wheel modifier.</summary>
        private MouseWheelZoomModifier _mouseWheelModifier;

        /// <summary> The view model for the selected points.</summary>
        private Chart2DSelectedPointsViewModel _selectedPointsModel;

        /// <summary> The x axis zoom.</summary>
        private AxisZoomChartModifier _xAxisZoom;

        /// <summary> The y axis zoom.</summary>
        private AxisZoomChartModifier _yAxisZoom;

        /// <summary> The grow modifier.</summary>
        private GrowToExtentsModifier _growMod;

        /// <summary> The zoom extent's modifier.</summary>
        private ZoomToExtentsModifier _zoomExtentsMod;

        /// <summary> The isotropic chart modifier.</summary>
        private IsotropicChartModifier _isotropicChartMod;

        /// <summary> The heatmap cell display modifier.</summary>
        private HeatmapCellViewChartModifier _heatmapCellMod;

        /// <summary> Context for the plot.</summary>
        private IPlotContext _plotContext;

        /// <summary> True to constrain zoom to extents.</summary>
        private bool _constrainZoomToExtents;

        /// <summary> The update suspender.</summary>
        private IUpdateSuspender _suspender;

        #endregion Instance Fields

        #region Properties

        /// <summary> Gets or sets a value indicating whether to grow extents on data change.</summary>
        /// <value> True if grow extents on data change, false if not.</value>
        public bool GrowExtentsOnDataChange { get; set; }

        /// <summary> Gets or sets a value indicating whether to zoom extents on data change.</summary>
        /// <value> True if zoom extents on data change, false if not.</value>
        public bool ZoomToExtentsOnDataChange { get; set; } = true;

        /// <summary> Gets or sets a value indicating whether we are currently using isotropic rendering.</summary>
        /// <value> True if we are using isotropic rendering, false if not.</value>
        public bool UseIsotropicRendering
        {
            // Enabled means present in the view model's modifier group. The getter returns false,
            // and the setter does nothing, while there is no SciChart2D view model.
            get => IsModifierEnabled(_isotropicChartMod);
            set => EnableModifier(_isotropicChartMod, value);
        }

        /// <summary> Gets the selected line style.</summary>
        /// <value> The selected line style.</value>
        private Style SelectedLineStyle { get; }
        
        /// <summary>
        /// Gets or sets the rollover tooltip template. 
        /// Defines the visual appearance of the tooltip associated 
        /// with a <see cref="SciChartSurface"/> series.
        /// </summary>
        public DataTemplate RolloverTooltipTemplate
        {
            get 
            {
                object value = GetValue(RolloverTooltipTemplateDependencyProperty);
                // A value set on the dependency property wins. Otherwise this falls back to the
                // control resource "RolloverTooltipTemplate", and the result is null if that
                // resource is absent.
                if (value is DataTemplate dataTemplate) return dataTemplate;
                return Resources["RolloverTooltipTemplate"] as DataTemplate;
            }
            set
            {
                SetValue(RolloverTooltipTemplateDependencyProperty, value);
                // Reapplies the template to series already on the surface; series added later
                // receive it in the collection-changed handler.
                UpdateRolloverModifierTooltip();
            }
        }

        /// <summary> Gets or sets the context of the plot.</summary>
        /// <value> The context of the plot.</value>
        public override IPlotContext PlotContextProvider
        {
            get => _plotContext;
            set
            {
                _plotContext = value;
                // The context menu is rebuilt from every newly assigned context.
                Surface.ContextMenu = ContextMenuFactory.GetContextMenu(_plotContext);
                _zoomModifier.Context = _plotContext;
            }
        }

        /// <summary> Gets the <see cref="SciChart2DChartViewModel"/>.</summary>
        /// <value> The chart view model 2D chart.</value>
        public SciChart2DChartViewModel ChartViewModel2DChart => ViewModel as SciChart2DChartViewModel;

        /// <summary> Gets the plot axis provider.</summary>
        public override IChartAxisProvider AxisProvider { get; }

        /// <summary> Determines if the Table X Value will be displayed in the Plot. If it is being displayed than zero will be seen in the X Axis. Otherwise it will be zero. </summary>
        public bool CollapseTableXValue { get; internal set; }
        #endregion properties

        #region Constructor

        /// <summary> Default constructor.</summary>
        public Chart2D():this(null)
        {
        }
        /// <summary> Constructor taking an argument for <see cref="SciChart2DChartViewModel"/>.</summary>
        /// <param name="chartViewModel"> The chart view model 2D chart.</param>
        public Chart2D(SciChart2DChartViewModel chartViewModel) 
        {
            // Modifiers must exist before InitializeComponent and before the PlotContextProvider
            // setter runs, because that setter writes _zoomModifier.Context and would fail on a
            // null field.
            InitChartModifiers();

            InitializeComponent();
            // Needs the Surface created by InitializeComponent as well as the modifiers.
            PlotContextProvider = new Chart2DContextProvider(this);
                                  
            AxisProvider = new Chart2DAxisProvider(Surface);
            SelectedLineStyle = Surface.Resources["SelectedLineStyle"] as Style;

            // Fires when the surface's RenderableSeries collection itself is replaced. Each new
            // collection then gets the CollectionChanged handler, which sets up the series added
            // to it.
            TrackRenderableSeries(true);
            Loaded += (s, e) => TrackRenderableSeries(true);
            Unloaded += (s, e) => TrackRenderableSeries(false);

            // Set last, after the modifiers, context and series listeners are in place.
            DataContext = chartViewModel;
        }

        /// <summary> Starts or stops listening for replacement of the surface's RenderableSeries.</summary>
        /// <param name="track"> True to listen, false to stop.</param>
        private void TrackRenderableSeries(bool track)
        {
            var descriptor = DependencyPropertyDescriptor.FromProperty(SciChartSurface.RenderableSeriesProperty, typeof(SciChartSurface));
            descriptor.RemoveValueChanged(Surface, SurfaceRenderableSeriesChanged);
            if(track)
            {
                descriptor.AddValueChanged(Surface, SurfaceRenderableSeriesChanged);
            }
        }

        /// <summary> Surface renderable series property changed.</summary>
        /// <param name="sender"> The sender.</param>
        /// <param name="e">      Event information.</param>
        private void SurfaceRenderableSeriesChanged(object sender, EventArgs e)
        {
            AddRenderableSeriesListeners();
        }

        /// <summary> Add listeners to the <see cref="Surface"/>'s Renderable Series.</summary>
        private void AddRenderableSeriesListeners()
        {
            Surface.RenderableSeries.CollectionChanged += RenderableSeriesCollectionChangedEvent;
        }

        /// <summary> Renderable series collection changed event.</summary>
        /// <param name="sender"> The sender.</param>
        /// <param name="args">   The arguments.</param>
        private void RenderableSeriesCollectionChangedEvent(object sender, NotifyCollectionChangedEventArgs args)
        {
            // NewItems is null for removals and resets, and OldItems is null for additions, so
            // each branch runs only when its list is present.
            var addedObjects = args.NewItems;
            if(addedObjects != null)
            {
                var newSeries = addedObjects.OfType<IRenderableSeries>();
                var vms = ChartViewModel2DChart.LineDataViewModels;
                foreach(var series in newSeries)
                {
                    series.SelectedSeriesStyle = SelectedLineStyle;
                    if(series is BaseRenderableSeries baseRenderSeries)
                    {
                        RolloverModifier.SetTooltipTemplate(series as BaseRenderableSeries, RolloverTooltipTemplate);
                    }
                    // Matches the series to its view model by comparing DataContext with
                    // RenderSeries. Without this the series keeps its default axis ids and may
                    // plot against the wrong axes.
                    UpdateRenderSeriesAfterChange(vms, series);
                    series.SelectionChanged += RenderableSeriesSelectionChanged;
                }
            }
            var removedObjects = args.OldItems;
            if(removedObjects != null)
            {
                var removedSeries = removedObjects.OfType<IRenderableSeries>();
                foreach(var series in removedSeries)
                {
                    series.SelectionChanged -= RenderableSeriesSelectionChanged;
                }
            }
        }

        /// <summary> Updates the Renderable series after a change.</summary>
        /// <param name="vms">    The vms.</param>
        /// <param name="series"> The series.</param>
        private static void UpdateRenderSeriesAfterChange(List<AbstractLineDataViewModel<IDataSeries, IRenderableSeriesViewModel>> vms, IRenderableSeries series)
        {
            foreach(var vm in vms)
            {
                // Reference comparison; only the first matching view model is applied.
                if(vm.RenderSeries == series.DataContext)
                {
                    series.XAxisId = vm.LineData.GetAxisId(Axis.X);
                    series.YAxisId = vm.LineData.GetAxisId(Axis.Y);

                    if(series is FastBandRenderableSeries fastBandRenderable && 
                        vm.LineData is LineData2D lineData2D)
                    {
                        fastBandRenderable.IsDigitalLine = lineData2D.UseDigitalLine;
                    }

                    break;
                }
            }
        }

        /// <summary> Updates the rollover modifier tooltip.</summary>
        private void UpdateRolloverModifierTooltip()
        {
            foreach(var series in Surface.RenderableSeries.OfType<BaseRenderableSeries>())
            {
                RolloverModifier.SetTooltipTemplate(series, RolloverTooltipTemplate);
            }
        }

        private void RenderableSeriesSelectionChanged(object sender, EventArgs e)
        {
            if(sender is IRenderableSeries renderable)
            {
                foreach(var vm in ChartViewModel2DChart.LineDataViewModels)
                {
                    IDataSeries dataSeries = vm.DataSeries;
                    // Selection is matched by DataSeries, unlike the axis and hit-test code, which
                    // match by DataContext.
                    if(renderable.DataSeries == dataSeries)
                    {
                        vm.SetSelected(renderable.IsSelected);
                        break;
                    }
                }
            }
        }

        /// <summary> The grow extents will grow the extents on the next update.</summary>
        protected void ForceExtentsGrowth()
        {
            // The flag is read on the next render, so the surface is invalidated to make that
            // render happen now.
            _growMod.UpdateRequired = true;
            Surface.InvalidateVisual();
        }

        /// <summary> Builds the default chart view model.</summary>
        /// <returns> A ChartViewModel.</returns>
        protected override ChartViewModel BuildDefaultChartViewModel()
        {
            // The placeholder id is used only for the default view model built when none is
            // supplied.
            return new SciChart2DChartViewModel("TemporaryChartId");
        }

        /// <summary> Prefs changed.</summary>
        /// <param name="sender"> Source of the event.</param>
        /// <param name="e">      Property changed event information.</param>
        private void PrefsChanged(object sender, PropertyChangedEventArgs e)
        {
            UpdateRenderQuality();
        }

        /// <summary> Updates the render quality.</summary>
        private void UpdateRenderQuality()
        {
            // Render quality comes from a shared preference registry rather than from this chart.
            Surface.RenderSurface = RenderQualityConverter.Convert(Themes.SciChartPrefRegistry.Singleton.PlotRenderQuality);
        }

        /// <summary> Updates the chart after view model change.</summary>
        protected override void UpdateChartAfterViewModelChange()
        {
            base.UpdateChartAfterViewModelChange();

            // These modifiers join the new view model's group each time the view model changes.
            // The rectangle zoom, isotropic and heatmap cell modifiers are not added here, so
            // rectangle zoom and isotropic rendering stay off until they are enabled explicitly.
            ChartViewModel2DChart.ModifierGroup.ChildModifiers.Add(_zoomPanModifier);
            ChartViewModel2DChart.ModifierGroup.ChildModifiers.Add(_bobberModifier);
            ChartViewModel2DChart.ModifierGroup.ChildModifiers.Add(_zoomToExtentsModifier);
            ChartViewModel2DChart.ModifierGroup.ChildModifiers.Add(_mouseWheelModifier);
            ChartViewModel2DChart.ModifierGroup.ChildModifiers.Add(_xAxisZoom);
            ChartViewModel2DChart.ModifierGroup.ChildModifiers.Add(_selectionModifier);
            ChartViewModel2DChart.ModifierGroup.ChildModifiers.Add(_yAxisZoom);
            ChartViewModel2DChart.ModifierGroup.ChildModifiers.Add(_growMod);
            ChartViewModel2DChart.ModifierGroup.ChildModifiers.Add(_zoomExtentsMod);

            // Styles are looked up from the surface resources; a missing key yields a null style.
            // The heatmap cell style is set here even though that modifier is not in the group.
            _selectionModifier.SelectionPolygonStyle = Surface.Resources["SelectionStyle"] as Style;
            _xAxisZoom.SelectionPolygonStyle = Surface.Resources["AxisZoomStyle"] as Style;
            _yAxisZoom.SelectionPolygonStyle = Surface.Resources["AxisZoomStyle"] as Style;
            _heatmapCellMod.CellPolygonStyle = Surface.Resources["HeatmapCellStyle"] as Style;
        }

        /// <summary> Adds the view model listeners.</summary>
        /// <param name="vm"> The view model to process.</param>
        protected override void AddViewModelListeners(ChartViewModel vm)
        {
            base.AddViewModelListeners(vm);

            if(vm is SciChart2DChartViewModel castedVm)
            {
                castedVm.LineDataViewModelUpdatedEvent += LineDataViewModelChanged;
                // The view model receives the same selected style that series get when they are
                // added.
                castedVm.SelectedLineStyle = SelectedLineStyle;
            }
        }

        /// <summary> Removes the view model listeners.</summary>
        /// <param name="vm"> The view model to process.</param>
        protected override void RemoveViewModelListeners(ChartViewModel vm)
        {
            base.RemoveViewModelListeners(vm);

            if(vm is SciChart2DChartViewModel castedVm)
            {
                castedVm.LineDataViewModelUpdatedEvent -= LineDataViewModelChanged;
            }
        }

        /// <summary> Initializes the chart modifiers.</summary>
        private void InitChartModifiers()
        {
            // With ClipModeX set to None, panning may move the X range past the data extents.
            _zoomPanModifier = new ZoomPanModifier
            {
                ExecuteOn = ExecuteOn.MouseLeftButton,
                ClipModeX = ClipMode.None
            };

            // DrawVerticalLine is switched off while heatmap data is present and back on once none
            // remains.
            _bobberModifier = new RolloverModifier
            {
                ShowTooltipOn = ShowTooltipOptions.MouseOver,
                SourceMode = SourceMode.AllVisibleSeries,
                DrawVerticalLine = true
            };

            // PlotContextProvider is still null at this point. The real context reaches the
            // modifier through the property setter called later in the constructor.
            _zoomModifier = new CustomRectangleZoomModifier(PlotContextProvider);
            _xAxisZoom = new AxisZoomChartModifier(Axis.X);
            _yAxisZoom = new AxisZoomChartModifier(Axis.Y);
            _zoomToExtentsModifier = new CustomZoomExtentsModifier();
            _selectedPointsModel = new Chart2DSelectedPointsViewModel {Chart = this};

            // Selected points are drawn in red at size 5.
            var color = System.Windows.Media.Color.FromRgb(255, 0, 0);
            _selectionModifier = new SimpleDataPointSelectionModifier(_selectedPointsModel)
            {
                SelectedPointColor = color,
                SelectedPointSize = 5.0
            };

            // Lets wheel zoom run even when another element has already marked the wheel event
            // handled.
            _mouseWheelModifier = new MouseWheelZoomModifier
            {
                ReceiveHandledEvents = true
            };

            _growMod = new GrowToExtentsModifier();
            _zoomExtentsMod = new ZoomToExtentsModifier();

            _isotropicChartMod = new IsotropicChartModifier();

            _heatmapCellMod = new HeatmapCellViewChartModifier();
        }

        /// <summary> Line data view model changed.</summary>
        /// <param name="sender"> Source of the event.</param>
        /// <param name="e">      Property changed event information.</param>
        private void LineDataViewModelChanged(object sender, PropertyChangedEventArgs e)
        {
            var property = e.PropertyName; 
            if(sender is LineDataViewModel castedVm)
            {
                switch(property)
                {
                    // Data changes only raise flags; the grow and zoom-to-extents modifiers
                    // rescale on their next update.
                    case "XData":
                    case "YData":
                    case "Y1Data":
                    case "ZValues":     
                        LineDataXyDataChanged();
                        break;
                    case "SelectedIndices":
                    case "RenderSeries":
                        // These property changes are logged and otherwise not acted on.
                        Logger.Info("{property} called, this is purposefully ignored.", property);
                        break;
                    case "UseDigitalLine":    
                        LineDataUseDigitalLineChanged(castedVm);
                        break;
                }
            }
        }

        /// <summary> Line data use digital line changed.</summary>
        /// <param name="vm"> The view model to process.</param>
        private void LineDataUseDigitalLineChanged(LineDataViewModel vm)
        {
            // Only XYY line data drives band series; the first band whose DataContext matches is
            // updated.
            if(vm.LineData is IXyySciLineData2D xYSciLineData2D)
            {
                foreach(var fastBand in Surface.RenderableSeries.OfType<FastBandRenderableSeries>())
                {
                    if(fastBand.DataContext == vm.RenderSeries)
                    {
                        fastBand.IsDigitalLine = xYSciLineData2D.UseDigitalLine;
                        break;
                    }
                }
            }
        }

        /// <summary> Line data x y data changed.</summary>
        private void LineDataXyDataChanged()
        {
            if(GrowExtentsOnDataChange)
            {
                _growMod.UpdateRequired = true;
            }
            if(ZoomToExtentsOnDataChange)
            {
                _zoomExtentsMod.UpdateRequired = true;
            }
        }

        /// <summary> Query if 'modifier' is modifier enabled.</summary>
        /// <param name="modifier"> The modifier.</param>
        /// <returns> True if modifier enabled, false if not.</returns>
        private bool IsModifierEnabled(IChartModifier modifier)
        {
            // False when the view model is not a SciChart2D view model.
            bool isEnabled = false;
            if(ChartViewModel2DChart != null)
            {
                isEnabled = ChartViewModel2DChart.ModifierGroup.ChildModifiers.Contains(modifier);
            }

            return isEnabled;
        }

        /// <summary> Enables the specified modifier.</summary>
        /// <param name="modifier"> The modifier.</param>
        /// <param name="enabled">  True to enable, false to disable.</param>
        private void EnableModifier(IChartModifier modifier, bool enabled)
        {
            // Idempotent: a modifier is never added twice, and removing an absent one does
            // nothing. Without a SciChart2D view model this is a no-op.
            if(ChartViewModel2DChart != null)
            {
                if(enabled)
                {
                    if(!ChartViewModel2DChart.ModifierGroup.ChildModifiers.Contains(modifier))
                    {
                        ChartViewModel2DChart.ModifierGroup.ChildModifiers.Add(modifier);
                    }
                }
                else if(ChartViewModel2DChart.ModifierGroup.ChildModifiers.Contains(modifier))
                {
                    ChartViewModel2DChart.ModifierGroup.ChildModifiers.Remove(modifier);
                }
            }
        }
        #endregion Constructor

        #region Methods
        /// <summary> Gets axes.</summary>
        /// <param name="axis"> The axis.</param>
        /// <returns> The axes.</returns>
        public List<AxisBase> GetAxes(Axis axis)
        {
            return SciChartAxisUtilities.GetAxes(Surface, axis);
        }

        /// <summary> Enables or disables the zoom to extents modifier.</summary>
        /// <param name="enabled"> True to enable</param>
        public void EnableZoomToExtents(bool enabled)
        {
            EnableModifier(_zoomExtentsMod, enabled);
        }

        /// <summary> Enables or disables the panning.</summary>
        /// <param name="enabled"> True to enable</param>
        public void EnablePanning(bool enabled)
        {
            EnableModifier(_zoomPanModifier, enabled);
        }

        /// <summary> Enables or disables the bobber.</summary>
        /// <param name="enabled"> True to enable</param>
        public void EnableBobber(bool enabled)
        {
            EnableModifier(_bobberModifier, enabled);
            // Heatmap cell display follows the bobber through IsEnabled rather than through group
            // membership.
            _heatmapCellMod.IsEnabled = enabled;
        }

        /// <summary> Enables or disables the rectangle zoom.</summary>
        /// <param name="enabled"> True to enable</param>
        public void EnableRectangleZoom(bool enabled)
        {
            EnableModifier(_zoomModifier, enabled);
        }

        /// <summary> Enables the point selection.</summary>
        /// <param name="enabled"> if set to <c>true</c> [enabled].</param>
        public void EnablePointSelection(bool enabled)
        {
            // Selection is switched with IsEnabled instead of group membership; IsSelectionEnabled
            // reads the same flag.
            _selectionModifier.IsEnabled = enabled;
        }

        /// <summary> Query if this bobber is enabled.</summary>
        /// <returns> True if enabled, false if not.</returns>
        public bool IsBobberEnabled()
        {
            return IsModifierEnabled(_bobberModifier);
        }

        /// <summary> Query if this panning is enabled.</summary>
        /// <returns> True if enabled, false if not.</returns>
        public bool IsPanningEnabled()
        {
            return IsModifierEnabled(_zoomPanModifier);
        }

        /// <summary> Query if this rectangle zoom is enabled.</summary>
        /// <returns> True if enabled, false if not.</returns>
        public bool IsRectangleZoomEnabled()
        {
            return IsModifierEnabled(_zoomModifier);
        }

        /// <summary> Query if this selection modifier is enabled.</summary>
        /// <returns>  True if enabled, false if not.</returns>
        public bool IsSelectionEnabled()
        {
            return _selectionModifier.IsEnabled;
        }

        /// <summary> Gets the extents.</summary>
        /// <returns> The extents.</returns>
        public Chart2DExtents GetExtents()
        {
            return new Chart2DExtents(this);
        }

        #region ZoomToExtents

        /// <summary> Zoom to extents.</summary>
        /// <param name="timeSpan"> (Optional) The time span.</param>
        public void ZoomToExtents(TimeSpan? timeSpan = null)
        {
            // A null time span falls back to the zoom-extents modifier's animation duration.
            timeSpan ??= _zoomToExtentsModifier.AnimatedTimeSpan;
            Surface.AnimateZoomExtents(timeSpan.Value);
        }

        /// <summary> Zoom to the previous chart view.</summary>
        internal void ZoomToPrevious()
        {
            // Does nothing when the surface has no zoom history manager.
            Surface.ZoomHistoryManager?.Undo();
        }

        /// <summary> Query if this chart has been zoomed in.</summary>
        /// <returns> True if zoom previous available, false if not.</returns>
        internal bool IsZoomPreviousAvailable()
        {
            // False without a history manager as well as when nothing can be undone.
            return Surface.ZoomHistoryManager != null && Surface.ZoomHistoryManager.CanUndo();
        }

        /// <summary> Determine if we should allow Zoom out.</summary>
        /// <returns> True if zoom out available, false if not.</returns>
        public bool IsZoomOutAvailable()
        {
            // While _constrainZoomToExtents is false, IsAxisAtExtents returns false for every
            // axis. Zoom out is then reported as available whenever the surface has at least one
            // axis, and it is reported as unavailable only when there are no axes.
            bool isAvailable = false;
            foreach(var axis in Surface.YAxes)
            {
                if(!IsAxisAtExtents(axis))
                {
                    isAvailable = true;
                    break;
                }
            }

            if(!isAvailable)
            {
                foreach(var axis in Surface.XAxes)
                {
                    if(!IsAxisAtExtents(axis))
                    {
                        isAvailable = true;
                        break;
                    }
                }
            }

            return isAvailable;
        }

        /// <summary> Query if 'axis' is at extents.</summary>
        /// <param name="axis"> The axis.</param>
        /// <returns> True if at extents, false if not.</returns>
        private bool IsAxisAtExtents(IAxis axis)
        {
            Tuple<double, double> delta = GetAxisMinMaxDelta(axis);

            double minDelta = delta.Item1;
            double maxDelta = delta.Item2;

            // Both ends must match the maximum range exactly. This is an exact floating-point
            // comparison, so a tiny difference counts as zoomed in.
            return (_constrainZoomToExtents && minDelta == 0 && maxDelta == 0);
        }

        /// <summary> Gets axis minimum maximum delta.</summary>
        /// <param name="axis"> The axis.</param>
        /// <returns> Returns a Tuple with min/max difference between visible range and max maximum range.</returns>
        private Tuple<double, double> GetAxisMinMaxDelta(IAxis axis)
        {
            DoubleRange currentRange = axis.VisibleRange.AsDoubleRange();
            DoubleRange maxRange = axis.GetMaximumRange().AsDoubleRange();
            // Returns (visible min - max min, visible max - max max). For example, a visible range
            // of 2..8 inside a maximum range of 0..10 gives (2, -2).
            return new Tuple<double, double>(currentRange.Min - maxRange.Min, currentRange.Max - maxRange.Max);
        }

        /// <summary> Zoom out.</summary>
        public void ZoomOut()
        {
            ZoomOutAxisCollection(Surface.XAxes);
            ZoomOutAxisCollection(Surface.YAxes);
        }

        /// <summary> Zoom out axis collection.</summary>
        /// <param name="axes"> The axes.</param>
        private void ZoomOutAxisCollection(AxisCollection axes)
        {
            foreach(var axis in axes)
            {
                ZoomOutAxis(axis);
            }
        }

        /// <summary> Zoom out axis.</summary>
        /// <param name="axis"> The axis.</param>
        private void ZoomOutAxis(IAxis axis)
        {
            // The new range is written into the clone rather than into the object returned by
            // GetMaximumRange. The clone also keeps the axis's own range type for
            // AnimateVisibleRangeTo.
            var zoomOutAxisRange = (IRange)axis.GetMaximumRange().Clone();
            DoubleRange maxRange = axis.GetMaximumRange().AsDoubleRange();
            DoubleRange visibleRange = axis.VisibleRange.AsDoubleRange();
            var diffRange = visibleRange.Max - visibleRange.Min;

            // Widens the visible range by half its width on each side, which doubles it. For
            // example, 4..6 (width 2) becomes 3..7. When constrained, the result is clipped to the
            // maximum range: 1..9 within 0..10 would become -3..13 and is clipped to 0..10.
            var newMin = visibleRange.Min - diffRange * 0.5;
            var newMax = visibleRange.Max + diffRange * 0.5;

            if(_constrainZoomToExtents)
            {
                if(newMin < maxRange.Min)
                {
                    newMin = maxRange.Min;
                }
                if(newMax > maxRange.Max)
                {
                    newMax =  maxRange.Max;
                }
            }

            zoomOutAxisRange.SetMinMax(newMin, newMax);
            // The zoom out is animated over half a second.
            axis.AnimateVisibleRangeTo(zoomOutAxisRange, TimeSpan.FromSeconds(.5));
        }

        #endregion ZoomToExtents

        /// <summary> Shows the save chart dialog.</summary>
        public void ShowSaveChartDialog()
        {
            // The dialog is modal; this call returns only after it is closed.
            Window dialog = new Window();

            SaveChartModel saveChartModel = new SaveChartModel(this, dialog);
            SaveSciChartAsImageInterface model = new SaveSciChartAsImageInterface(saveChartModel);
            dialog.Content = model;

            dialog.SizeToContent = SizeToContent.WidthAndHeight;
            dialog.ResizeMode = ResizeMode.NoResize;
            dialog.Title = "Export Plot";
            dialog.ShowDialog();
        }

        /// <summary> Saves a chart to clipboard.</summary>
        public void SaveChartToClipboard()
        {
            // The wait cursor is restored in the finally block even if the export or the clipboard
            // call throws.
            Mouse.OverrideCursor = Cursors.Wait;
            try
            {
                var bitmapSource = Surface.ExportToBitmapSource();
                // The clipboard is cleared first so that only the image remains on it.
                Clipboard.Clear();
                Clipboard.SetImage(bitmapSource);
            }
            finally
            {
                Mouse.OverrideCursor = null;
            }
        }

        /// <summary> Forces a context menu to close.</summary>
        public void ForceContextMenuToClose()
        {
            System.Windows.Controls.ContextMenu menu = Surface.ContextMenu;
            if (menu != null)
            {
                menu.IsOpen = false;
            }
        }

        /// <summary> Mouse moved.</summary>
        /// <param name="sender"> The sender.</param>
        /// <param name="e">      Mouse event information.</param>
        private void MouseMoved(object sender,MouseEventArgs e)
        {
            Chart2DMouseBehavior.MouseMoved(ChartViewModel2DChart, Surface, e);
        }

        /// <summary> Mouse left.</summary>
        /// <param name="sender"> The sender.</param>
        /// <param name="e">      Mouse event information.</param>
        private void MouseLeft(object sender, MouseEventArgs e)
        {
            Chart2DMouseBehavior.MouseLeft(ChartViewModel2DChart);
        }
        #endregion Methods

        #region Events and EventHandlers

        /// <inheritdoc cref="IPlot.SuspendUpdates"/>
        public override void SuspendUpdates()
        {
            // Only one suspender is held at a time, so repeated calls do not nest. A second
            // SuspendUpdates is a no-op, and a single ResumeUpdates ends the suspension however
            // many suspends came before. The Mutex instance serves only as the monitor object for
            // the lock statement.
            lock(_suspenderLock)
            {
                if(_suspender == null)
                {
                    Logger.Debug("Suspending updates");
                    _suspender = Surface.SuspendUpdates();
                }
            }
        }

        /// <inheritdoc cref="IPlot.ResumeUpdates"/>
        public override void ResumeUpdates()
        {
            lock(_suspenderLock)
            {
                if(_suspender != null)
                {
                    Logger.Debug("Resuming updates");
                    // Disposing the suspender lets the surface redraw again. The field is cleared
                    // so that the next SuspendUpdates takes a new one.
                    _suspender.Dispose();
                    _suspender = null;
                }
            }
        }
        #endregion // event and eventhandlers

        #region Methods that must be implemented...

        /// <inheritdoc cref="AbstractChart.ClearChart"/>
        protected override void ClearChart()
        {
            Logger.Trace("Clear Chart called");
        }

        /// <inheritdoc cref="AbstractChart.LineDataRemoved"/>
        protected override void LineDataRemoved(IList<ILineData> lineData)
        {
            // The vertical line returns only when no heatmap data is left after the removal.
            if(!ViewModel.LineData.OfType<IHeatMapData>().Any())
            {
                _bobberModifier.DrawVerticalLine = true;
            }
        }

        /// <inheritdoc cref="AbstractChart.LineDataAdded"/>
        protected override void LineDataAdded(IList<ILineData> lineData)
        {
            // Any heatmap among the line data hides the rollover's vertical line.
            if(ViewModel.LineData.OfType<IHeatMapData>().Any())
            {
                _bobberModifier.DrawVerticalLine = false;
            }
        }

        /// <inheritdoc cref="AbstractChart.LineDataReset"/>
        protected override void LineDataReset(IList<ILineData> lineData)
        {
            Logger.Trace("Clear Line Data for Chart");
        }

        /// <inheritdoc cref="AbstractChart.MetaDataRemoved"/>
        protected override void MetaDataRemoved(IList<IChartMetaData> metaData)
        {
            Logger.Trace("MetaDataRemoved called");
        }

        /// <inheritdoc cref="AbstractChart.MetaDataAdded"/>
        protected override void MetaDataAdded(IList<IChartMetaData> metaData)
        {
            Logger.Trace("MetaDataAdded called");
        }

        /// <inheritdoc cref="AbstractChart.ClearMetaData"/>
        protected override void ClearMetaData()
        {
            Logger.Trace("ClearMetaData called");
        }

        /// <summary> This method saves the Chart 2D to a bitmap source.</summary>
        /// <returns> The chart to a bitmap source.</returns>
        public System.Windows.Media.Imaging.BitmapSource SaveToBitmapSource()
        {
            // Width and height are truncated to whole pixels at 96 dpi. The control must be laid
            // out with a non-zero size, or the bitmap cannot be created. The whole control is
            // rendered, whereas the clipboard copy exports only the surface.
            System.Windows.Media.Imaging.RenderTargetBitmap bitmap = new System.Windows.Media.Imaging.RenderTargetBitmap(
                (int)ActualWidth, //width 
                (int)ActualHeight, //height 
                96, //dpi-x 
                96, //dpi-y 
                System.Windows.Media.PixelFormats.Pbgra32 // pixelformat 
            );
            bitmap.Render(this);
            return bitmap;
        }

        /// <summary> Copying the chart to the clipboard as vector graphics is not supported; this does nothing.</summary>
        public void CopyToClipBoardAsVector()
        {
        }

        /// <inheritdoc cref="AbstractChart.SetVerticalChartGroup"/>
        public override void SetVerticalChartGroup(string value)
        {
            Surface.SetValue(SciChartGroup.VerticalChartGroupProperty, value);
        }

        /// <inheritdoc cref="AbstractChart.SetHorizontalChartGroup"/>
        public override void SetHorizontalChartGroup(string value)
        {
            Surface.SetValue(HorizontalGroupHelper.HorizontalChartGroupProperty, value);
        }

        /// <inheritdoc cref="AbstractChart.SetVerticalMouseEventGroup"/>
        public override void SetVerticalMouseEventGroup(string guid)
        {
            // Without a SciChart2D view model the mouse event group is not set.
            if(ChartViewModel2DChart != null)
            {
                ChartViewModel2DChart.ModifierGroup.MouseEventGroup = guid;

                //It's not clear why "MouseEventGroup" doesn't work for all the different modifiers.
                //However, this addresses the issue by using SCiChart's MouseManager
                var group = guid;
                SciChart.Core.Utility.Mouse.MouseManager.SetMouseEventGroup(ChartViewModel2DChart.ModifierGroup, group);
            }
        }
        #region Hit Testing
        /// <summary> Returns a dictionary of the lineData:HitTestInfo at the specified MouseCoordinate.</summary>
        /// <param name="mouseCoordinate">    The mouse coordinate.</param>
        /// <param name="coordinateRadius">   Coordinate radius.</param>
        /// <param name="interpolate">        (Optional) True to interpolate.</param>
        /// <returns> A Dictionary&lt;ILineData,HitTestInfo&gt;</returns>
        /// <remarks>
        /// This method is so named to avoid confusion with UIElement.HitTest 
        /// It uses IRenderableSeries.HitTest to discover if any series intersects with the cursor 
        /// </remarks>
        public Dictionary<ILineData, HitTestInfo> PerformSeriesHitTest(System.Windows.Point mouseCoordinate, double coordinateRadius, bool interpolate = false)
        {
            // Series with no matching view model are skipped. Two series mapped to the same line
            // data would make Add throw on the duplicate key.
            Dictionary<ILineData, HitTestInfo> lineDataToHitTestInfo = new Dictionary<ILineData, HitTestInfo>();
            foreach(var renderSeries in Surface.RenderableSeries)
            {
                ILineData lineData = null;

                foreach(var vm in ChartViewModel2DChart.LineDataViewModels)
                {
                    if(vm.RenderSeries == renderSeries.DataContext)
                    {
                        lineData = vm.LineData;
                        break;
                    }
                }

                if(lineData != null)
                {
                    HitTestInfo info = renderSeries.HitTestProvider.HitTest(mouseCoordinate, coordinateRadius, interpolate);
                    lineDataToHitTestInfo.Add(lineData, info);
                }
            }

            return lineDataToHitTestInfo;
        }
        #endregion Hit Testing
        #endregion Methods that must be implemented...
    }
}
