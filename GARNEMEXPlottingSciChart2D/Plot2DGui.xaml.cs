using GARNEMEX.Plotting.Core;
using GARNEMEX.Plotting.Core.Charts;
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using GARNEMEX.Plotting.Core.Controller;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.Core.DataModel.MetaData;
using GARNEMEX.Plotting.Core.ViewModel;
using GARNEMEX.Plotting.SciChart2D.Charts;
using GARNEMEX.Plotting.SciChart2D.Charts.State;
using GARNEMEX.Plotting.SciChart2D.Controller;
using GARNEMEX.Plotting.SciChart2D.ViewModel;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace GARNEMEX.Plotting.SciChart2D
{
    /// <summary>
    /// A usercontrol that provides pan and zoom and data visualization through its Charts
    /// </summary>
    public partial class Plot2DGui : AbstractPlot<Chart2D>
    {
        #region Dependency Properties

        /// <summary>
        /// Whether or not data with matching X values in multiple lines shows only one X value.
        /// Implemented as a DependencyProperty so that it can be used in the UI bindings.
        /// </summary>
        public static readonly DependencyProperty CollapseTableXValuesDependencyProperty =
            DependencyProperty.Register("CollapseTableXValues", typeof(bool), typeof(Plot2DGui), new UIPropertyMetadata(false, OnCollapseTableXValuesChanged));

        private readonly Chart2DProvider _provider;

        private readonly IPlotContext _globalContext;

        /// <summary>
        /// Defaults to true; the change callback pushes each new value to the chart controller,
        /// which keeps the controller in step even when the value arrives through a binding.
        /// </summary>
        public static readonly DependencyProperty ZoomToExtentsOnDataChangeProperty = DependencyProperty.Register("ZoomToExtentsOnDataChange", typeof(bool), typeof(Plot2DGui), new UIPropertyMetadata(true, OnZoomToExtentsOnDataChangeChanged));

        protected override Grid GridInterface => ChartGrid;

        public bool IsPanningEnabled
        {
            get => Chart2DController.IsPanningEnabled;
            set => Chart2DController.IsPanningEnabled = value;
        }
        public bool IsBobberEnabled
        {
            get => Chart2DController.IsBobberEnabled;
            set => Chart2DController.IsBobberEnabled = value;
        }
        public bool IsSelectionEnabled
        {
            get => Chart2DController.IsSelectionEnabled;
            set => Chart2DController.IsSelectionEnabled = value;
        }
        public bool IsRectangleZoomEnabled
        {
            get => Chart2DController.IsRectangleZoomEnabled;
            set => Chart2DController.IsRectangleZoomEnabled = value;
        }
        public bool GrowExtentsOnDataChange
        {
            get => Chart2DController.GrowExtentsOnDataChange;
            set => Chart2DController.GrowExtentsOnDataChange = value;
        }

        /// <summary>
        /// Whether or not to zoom to extents whenever new data is set.  Does not apply to manually added data, however.
        /// </summary>
        public bool ZoomToExtentsOnDataChange
        {
            get => (bool)GetValue(ZoomToExtentsOnDataChangeProperty);
            set => SetValue(ZoomToExtentsOnDataChangeProperty, value);
        }

        /// <summary>
        /// Data where the X values match in multiple lines shows only one X value instead of several.
        /// Makes data display with a database query table appearance
        /// </summary>
        public bool CollapseTableXValues
        {
            get => (bool)GetValue(CollapseTableXValuesDependencyProperty);
            set
            {
                // The controller is updated before the dependency property so it already holds the
                // new value when bound UI reacts. A value set directly through a binding skips
                // this setter and reaches the controller through the change callback.
                Chart2DController.CollapseTableXValues = value;
                SetValue(CollapseTableXValuesDependencyProperty, value);
            }
        }

        public Visibility LegendVisibility
        {
            get => Chart2DController.LegendVisibility;
            set => Chart2DController.LegendVisibility = value;
        }

        /// <summary>
        /// Access to all the line data
        /// </summary>
        public List<LineData> LineData
        {
            get
            {
                var lineData = new List<LineData>();
                foreach (var chart in SortedCharts)
                {
                    // Only entries that are LineData are collected; other line types in a chart's
                    // view model are silently skipped.
                    lineData.AddRange(chart.ViewModel.LineData.OfType<LineData>());
                }

                return lineData;
            }
        }

        /// <summary>
        /// A template to use for what data appears when the mouse hovers over a point. The DataContext is a List{SeriesInfo}
        /// </summary>
        public DataTemplate RolloverTooltipTemplate
        {
            // When no template has been assigned, falls back to the control's own resource keyed
            // "RolloverTooltipTemplate"; yields null if that resource is missing or is not a
            // DataTemplate.
            get => Chart2DController.RolloverTooltipTemplate ?? Resources["RolloverTooltipTemplate"] as DataTemplate;
            set => Chart2DController.RolloverTooltipTemplate = value;
        }

        /// <summary>
        /// Whether or not to use isotropic rendering.  If enabled, all charts will have equal x and y scales.
        /// </summary>
        public bool UseIsotropicRendering
        {
            get => Chart2DController.UseIsotropicRendering;
            set => Chart2DController.UseIsotropicRendering = value;
        }

        public Chart2DStateController StateController => Chart2DController.StateController;

        #endregion Dependency Properties

        /// <summary>
        /// Yields null if the base controller is not a Chart2DController; the constructor always
        /// assigns one, so members that use this rely on that assignment.
        /// </summary>
        private Chart2DController Chart2DController => ChartController as Chart2DController;

        /// <summary>
        /// Initializes a new instance of the <see cref="Plot2DGui"/> class. 
        /// </summary>
        public Plot2DGui()
        {
            // The provider is handed the method itself rather than a list, so it sees charts added
            // or removed later.
            _provider = new Chart2DProvider(GetSortedCharts);
            // The controller must exist before InitializeComponent, because XAML-set properties on
            // this control forward to it.
            ChartController = new Chart2DController(_provider);
            // Created after the controller so the context menu options can read the state
            // controller.
            _globalContext = new GlobalPlotContext(this);
            InitializeComponent();
        }

        protected override PlotViewModel BuildDefaultViewModel()
        {
            return new SciChart2DPlotViewModel();
        }

        private static void OnZoomToExtentsOnDataChangeChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is Plot2DGui gui)
            {
                gui.Chart2DController.ZoomToExtentsOnDataChange = (bool)e.NewValue;
            }
        }

        private static void OnCollapseTableXValuesChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is Plot2DGui gui)
            {
                gui.Chart2DController.CollapseTableXValues = (bool)e.NewValue;
            }
        }
        
        public IEnumerable<Chart2D> GetSortedCharts()
        {
            var charts = new List<Chart2D>();
            foreach (var chart in SortedCharts)
            {
                // Null entries in SortedCharts are dropped, so callers get only real charts.
                if (chart != null)
                {
                    charts.Add(chart);
                }
            }

            return charts;
        }
        public IPlotContext GetGlobalPlotContext()
        {
            return _globalContext;
        }

        /// <summary>
        /// Where the Chart gets constructed in derived classes.
        /// </summary>
        protected override Chart2D BuildChart(ChartViewModel viewModel)
        {
            var chart = new Chart2D(viewModel as SciChart2DChartViewModel);
            chart.PlotContextProvider = new Chart2DControllerContextProvider(_provider, Chart2DController, chart);

            return chart;
        }

        public Dictionary<string, Chart2DExtents> GetDataExtents()
        {
            Dictionary<string, Chart2DExtents> dictionaryOfExtents = new Dictionary<string, Chart2DExtents>();
            foreach (var chartKeyPair in ChartCache)
            {
                // Charts that are cached as null still get a key, with a null extents value. A
                // duplicate key in ChartCache would make Add throw.
                dictionaryOfExtents.Add(chartKeyPair.Key, chartKeyPair.Value?.GetExtents());
            }

            return dictionaryOfExtents;
        }

        public void ZoomToExtents(params string[] chartNames)
        {
            // A null array, such as from an explicit null argument, and an empty array both zoom
            // every chart.
            if (chartNames == null)
            {
                ZoomAllToExtents();
            }
            else if (chartNames.Length > 0)
            {
                ZoomSelectionToExtents(chartNames);
            }
            else
            {
                ZoomAllToExtents();
            }
        }

        private void ZoomSelectionToExtents(IEnumerable<string> chartIds)
        {
            // Ids that do not resolve to a chart view model are skipped without error.
            var chartsToZoom = chartIds.Select(chartId => ViewModel.GetChartFromId(chartId)).Where(chart => chart != null).ToList();
            foreach (var chartViewModel in chartsToZoom)
            {
                var chart = GetChart(chartViewModel);
                chart?.ZoomToExtents();
            }
        }
        /// <summary>
        /// Replaces all <see cref="GARNEMEX.Plotting.SciChart2D.Charts.SeriesAnnotations.SeriesAnnotation"/> present in all base <see cref="Chart2D"/>. If annotationData is empty or null all annotations will be cleared.
        /// </summary>
        /// <param name="annotationData">The data to make the annotation series from.</param>
        [Obsolete("Please use the Plot2DGui's View Model in order to modify the annotation data.  This is planned for removal.")]
        public void SetAnnotationData(List<IAnnotationData> annotationData)
        {
            if (ViewModel is SciChart2DPlotViewModel plotViewModel)
            {
                plotViewModel.SetAnnotationData(annotationData);
            }
        }

        /// <summary>
        /// Clears all current annotations on all the charts.
        /// </summary>
        [Obsolete("Please use the Plot2DGui's View Model in order to modify the annotation data.  This is planned for removal.")]
        public void ClearAnnotationData()
        {
            if (ViewModel is SciChart2DPlotViewModel plotViewModel)
            {
                plotViewModel.ClearAnnotationData();
            }
        }

        /// <summary>
        ///  Appends all provided annotation data to their respective charts. Duplicates will not be added. If annotationData is empty or null does nothing. If their referenced chart is not found, it will add data to the provider and create a new annotation series.
        /// </summary>
        /// <param name="annotationData">The data to make the annotation series from.</param>
        [Obsolete("Please use the Plot2DGui's View Model in order to modify the annotation data.  This is planned for removal.")]
        public void AddAnnotationData(List<IAnnotationData> annotationData)
        {
            if (ViewModel is SciChart2DPlotViewModel plotViewModel)
            {
                plotViewModel.AddAnnotationData(annotationData);
            }
        }

        private void ZoomAllToExtents()
        {
            foreach (var chart in SortedCharts)
            {
                chart?.ZoomToExtents();
            }
        }
    }
}
