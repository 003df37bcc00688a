/*
 * Hosts a set of charts in a derived class's Grid and keeps them in step with a PlotViewModel
 * taken from the DataContext. Changes to the view model's chart collection are marshalled to the
 * UI thread and turned into chart builds or removals. Each new chart is cached by ChartId,
 * appended to SortedCharts and placed in a grid row or column, after which the ChartController
 * links the first chart, the last chart and the ones between. Grid row and column definitions are
 * bound back to the plot's ChartWidth, ChartHeight and min/max properties, so sizing is driven
 * from those dependency properties. Derived classes supply GridInterface, the default view model
 * and chart construction, and must assign a ChartController before charts arrive.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media.Imaging;
using Panel = System.Windows.Controls.Panel;
using NLog;
using GARNEMEX.Plotting.Core.Controller;
using GARNEMEX.Plotting.Core.ViewModel;
using GARNEMEX.Plotting.Core.Charts;
using GARNEMEX.Plotting.Core.Utilities;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.Core.DataModel.MetaData;

namespace GARNEMEX.Plotting.Core
{
	/// <summary>
	/// This class handles the data context and various plot events associated with adding, removing and re-binding 
	/// the charts of the plot.
	/// </summary>
	/// <typeparam name="C">A type deriving from AbstractChart</typeparam>
	public abstract class AbstractPlot<C> : UserControl where C : AbstractChart
	{

		#region Fields

		private static readonly Logger Logger = LogManager.GetCurrentClassLogger();

		/// <summary>
		/// Each Chart* dependency property defaults to the default of the matching WPF property,
		/// here the control's own MinWidth, so a bound ColumnDefinition starts at the value it
		/// would have had unbound. The registered name must equal the CLR property name, because
		/// BindElement binds by DependencyProperty.Name with the plot as source.
		/// </summary>
		public static readonly DependencyProperty ChartMinWidthDependencyProperty = DependencyProperty.Register("ChartMinWidth",
		typeof(double), typeof(AbstractPlot<C>), new PropertyMetadata(MinWidthProperty.DefaultMetadata.DefaultValue));

		public static readonly DependencyProperty ChartMaxWidthDependencyProperty = DependencyProperty.Register("ChartMaxWidth",
		typeof(double), typeof(AbstractPlot<C>), new PropertyMetadata(MaxWidthProperty.DefaultMetadata.DefaultValue));

		public static readonly DependencyProperty ChartMinHeightDependencyProperty = DependencyProperty.Register("ChartMinHeight",
		typeof(double), typeof(AbstractPlot<C>), new PropertyMetadata(MinHeightProperty.DefaultMetadata.DefaultValue));

		public static readonly DependencyProperty ChartMaxHeightDependencyProperty = DependencyProperty.Register("ChartMaxHeight",
		typeof(double), typeof(AbstractPlot<C>), new PropertyMetadata(MaxHeightProperty.DefaultMetadata.DefaultValue));

		/// <summary>
		/// Height and width are GridLength rather than double, so callers can use star or Auto
		/// sizing; the default is the star default of RowDefinition.Height or
		/// ColumnDefinition.Width.
		/// </summary>
		public static readonly DependencyProperty ChartHeightDependencyProperty = DependencyProperty.Register("ChartHeight",
		typeof(GridLength), typeof(AbstractPlot<C>), new PropertyMetadata(RowDefinition.HeightProperty.DefaultMetadata.DefaultValue));

		public static readonly DependencyProperty ChartWidthDependencyProperty = DependencyProperty.Register("ChartWidth",
		typeof(GridLength), typeof(AbstractPlot<C>), new PropertyMetadata(ColumnDefinition.WidthProperty.DefaultMetadata.DefaultValue));


		/// <summary>
		/// Maps ChartId to its chart; GetChart reads through it and GetOrAddChart fills it, so at
		/// most one chart exists per id.
		/// </summary>
		protected Dictionary<string, C> ChartCache { get; } = new Dictionary<string, C>(); // Some charts can have the same title
		/// <summary>
		/// Charts in the order they were built; UpdateChartBindings takes the first and last
		/// entries, and AdjustChartGridPositions uses each index as the grid row or column.
		/// </summary>
		protected List<C> SortedCharts { get; } = new List<C>();

		/// <summary>
		/// Guards the look-up-then-build sequence in GetOrAddChart; the other methods that touch
		/// the cache do not take it.
		/// </summary>
		private readonly object _chartLock = new object();

		#endregion



		#region Properties

		public double ChartMaxWidth
		{
			get { return (double)GetValue(ChartMaxWidthDependencyProperty); }
			set { SetValue(ChartMaxWidthDependencyProperty, value); }
		}
		public double ChartMinWidth
		{
			get { return (double)GetValue(ChartMinWidthDependencyProperty); }
			set { SetValue(ChartMinWidthDependencyProperty, value); }
		}
		public double ChartMaxHeight
		{
			get { return (double)GetValue(ChartMaxHeightDependencyProperty); }
			set { SetValue(ChartMaxHeightDependencyProperty, value); }
		}
		public double ChartMinHeight
		{
			get { return (double)GetValue(ChartMinHeightDependencyProperty); }
			set { SetValue(ChartMinHeightDependencyProperty, value); }
		}
		public GridLength ChartHeight
		{
			get { return (GridLength)GetValue(ChartHeightDependencyProperty); }
			set { SetValue(ChartHeightDependencyProperty, value); }
		}
		public GridLength ChartWidth
		{
			get { return (GridLength)GetValue(ChartWidthDependencyProperty); }
			set { SetValue(ChartWidthDependencyProperty, value); }
		}

		/// <summary>
		/// Both forwarding properties read and write ViewModel directly, and ViewModel stays null
		/// until the first DataContextChanged event, so they need a data context first.
		/// </summary>
		public Visibility SharedAxisVisibility
		{
			get
			{
				return ViewModel.SharedAxisVisibility;
			}
			set
			{
				ViewModel.SharedAxisVisibility = value;
			}

		}

		public ChartDirectionality ChartDirectionality
		{
			get
			{
				return ViewModel.ChartDirection;
			}
			set
			{
				ViewModel.ChartDirection = value;
			}
		}

		public PlotViewModel ViewModel { get; private set; }
		#endregion

		#region To Be Implemented In Derived Classes
		protected abstract Grid GridInterface { get; }
		protected abstract PlotViewModel BuildDefaultViewModel();
		protected abstract C BuildChart(ChartViewModel viewModel);
		#endregion

		/// <summary>
		/// Must be assigned by the derived class before any chart is added, since GetOrAddChart
		/// registers every new chart with it and UpdateChartBindings calls it once two or more
		/// charts exist.
		/// </summary>
		protected ChartController<C> ChartController { get; set; }

		#region Constructor

		/// <summary>
		/// Constructor.
		/// </summary>
		protected AbstractPlot()
		{
			// Nothing is built until a DataContext arrives; this subscription is the entry point
			// for all chart creation.
			DataContextChanged += DataContextChangedEvent;
		}

		#endregion


		#region View Model Events
		private void DataContextChangedEvent(object sender, DependencyPropertyChangedEventArgs args)
		{
			Logger.Debug("DataContextChanged for chart.");
			// Handlers are removed from the previous view model first, so a replaced view model no
			// longer drives this plot.
			if (ViewModel != null)
			{
				ViewModel.ChartViewModels.CollectionChanged -= ChartViewModelsChangedEvent;
				ViewModel.PropertyChanged -= ViewModelPropertyChanged;
			}
			if (args.NewValue is PlotViewModel viewModel)
			{
				ViewModel = viewModel;
				ViewModel.ChartViewModels.CollectionChanged += ChartViewModelsChangedEvent;
				ViewModel.PropertyChanged += ViewModelPropertyChanged;
				// ResetCharts throws away every existing chart and builds one per item in the new
				// collection.
				ResetCharts();
			}
			else
			{
				// Any data context that is not a PlotViewModel, null included, is replaced by a
				// default view model; setting DataContext raises this event again, and that second
				// pass takes the branch above and subscribes to it.
				DataContext = BuildDefaultViewModel();
			}

		}

		private void ViewModelPropertyChanged(object sender, PropertyChangedEventArgs args)
		{
			// Do this to either run it on a UI thread or queue on on UI thread based on if the events are actually on the
			// UI thread.  Debugging with breakpoints causes this.Dispatcher.CheckAccess() flip; causing Freezable sealed exceptions
			// without the other Dispatcher that attempts to run the event on the UI thread.
			if (this.Dispatcher.CheckAccess())
			{
				ViewModelPropertyChangedUiThread(args);
			}
			else
			{
				this.Dispatcher.InvokeAsync(() => ViewModelPropertyChangedUiThread(args));
			}
		}

		private void ViewModelPropertyChangedUiThread(PropertyChangedEventArgs e)
		{
			// Only these three properties affect how charts are bound to each other; every other
			// property change is ignored here.
			switch (e.PropertyName)
			{
				case "SharedAxis":
				case "ChartDirection":
				case "SharedAxisVisibility":
					UpdateChartBindings();
					break;
			}
		}

		private void ResetCharts()
		{
			ClearAllCharts();
			AddCharts(ViewModel.ChartViewModels);
		}

		private void ChartViewModelsChangedEvent(object sender, NotifyCollectionChangedEventArgs args)
		{
			// Do this to either run it on a UI thread or queue on on UI thread based on if the events are actually on the
			// UI thread.  Debugging with breakpoints causes this.Dispatcher.CheckAccess() flip; causing Freezable sealed exceptions
			// without the other Dispatcher that attempts to run the event on the UI thread.
			if (this.Dispatcher.CheckAccess())
			{
				ChartViewModelsChangedUiThread(args);
			}
			else
			{
				this.Dispatcher.InvokeAsync(() => ChartViewModelsChangedUiThread(args));
			}
		}

		private void ChartViewModelsChangedUiThread(NotifyCollectionChangedEventArgs args)
		{
			// Actions not listed here leave the charts unchanged.
			switch (args.Action)
			{
				case NotifyCollectionChangedAction.Add:
					AddCharts(args.NewItems.OfType<ChartViewModel>());
					break;
				case NotifyCollectionChangedAction.Remove:
					RemoveCharts(args.OldItems.OfType<ChartViewModel>());
					break;
				case NotifyCollectionChangedAction.Replace:
					ReplaceCharts(args.NewItems.OfType<ChartViewModel>(), args.OldItems.OfType<ChartViewModel>());
					break;
				case NotifyCollectionChangedAction.Reset:
					ResetCharts();
					break;
			}
		}

		private void ReplaceCharts(IEnumerable<ChartViewModel> newCharts, IEnumerable<ChartViewModel> oldCharts)
		{
			// New charts are added before old ones are removed, and an old view model whose
			// ChartId also appears among the new items is kept. Example: replacing a view model
			// with ChartId A by another with ChartId A removes nothing, and AddCharts has already
			// set the existing chart's DataContext to the new view model.
			AddCharts(newCharts);
			// newIds is a lazy query, so it is re-run against newCharts for every old item checked
			// in the loop.
			var newIds = newCharts.Select(newChart => newChart.ChartId);
			var toRemove = new List<ChartViewModel>();
			foreach (var oldChart in oldCharts)
			{
				var oldId = oldChart.ChartId;
				if (!newIds.Contains(oldId))
				{
					toRemove.Add(oldChart);
				}
			}
			RemoveCharts(toRemove);
		}
		private void AddCharts(IEnumerable<ChartViewModel> chartViewModels)
		{
			// Add all chart view models
			foreach (var viewModel in chartViewModels)
			{
				if (viewModel == null) continue;
				// GetOrAddChart returns the cached chart for this ChartId or builds one; either
				// way its DataContext is set to this view model, so a repeated id rebinds the
				// existing chart.
				var chart = GetOrAddChart(viewModel);
				chart.DataContext = viewModel;
			}
			// Rebinding runs once after the whole batch rather than once per chart.
			UpdateChartBindings();
		}

		protected void UpdateChartBindings()
		{
			// No binding is made with zero or one chart. Example with four charts: index 3 is
			// passed as lowChart, index 0 as highChart, and indices 1 and 2 as otherCharts.
			if (SortedCharts.Count > 1)
			{
				C lowChart = SortedCharts[SortedCharts.Count - 1]; // This is the bottom
				C highChart = SortedCharts[0]; // This is the top

				var otherCharts = new List<C>();
				for (int i = 1; i < SortedCharts.Count - 1; i++)
					otherCharts.Add(SortedCharts[i]);

				ChartController.BindChart(ViewModel.SharedAxisVisibility, ViewModel.ChartDirection, ViewModel.SharedAxis, lowChart, highChart, otherCharts.ToArray());
			}
		}

		private void RemoveCharts(IEnumerable<ChartViewModel> chartViewModels)
		{
			// Remove any chart that matches the title of the chart view model
			foreach (var viewModel in chartViewModels)
			{
				if (viewModel == null) continue;
				// Charts are found by ChartId, so a view model with the same id as a cached chart
				// removes that chart even if it is a different instance.
				var chart = GetChart(viewModel);
				if (chart != null)
				{
					RemoveChartFromInterface(chart);
				}
			}

			UpdateChartBindings();
		}

		private void ClearAllCharts()
		{
			// Unlike ClearLineData, this leaves the ChartController and the view model's line data
			// untouched; it only empties the grid and both chart collections.
			GridInterface?.Children.Clear();
			GridInterface?.RowDefinitions.Clear();
			GridInterface?.ColumnDefinitions.Clear();
			SortedCharts.Clear();
			ChartCache.Clear();
		}
		#endregion

		#region Chart Manipulation
		private C GetOrAddChart(ChartViewModel viewModel)
		{
			C retChart;
			lock (_chartLock)
			{
				retChart = GetChart(viewModel);
				// If we couldn't get it, build it and add it to the cache.
				if (retChart == null)
				{
					// The chart is cached before the view model is added to
					// ViewModel.ChartViewModels, so when that Add raises CollectionChanged on the
					// UI thread and re-enters AddCharts, GetChart finds this chart instead of
					// building a second one; the lock is re-entrant on the same thread.
					retChart = BuildChart(viewModel);
					// Each chart is registered alone with an empty array of partners; linking
					// between charts happens in UpdateChartBindings.
					ChartController.RegisterChart(retChart, new C[0]);
					var title = viewModel.ChartId;
					ChartCache.Add(title, retChart);
					// Appending here fixes the chart's place in SortedCharts, which decides its
					// grid index and whether it is passed as the high or low chart.
					SortedCharts.Add(retChart);
					bool addToViewModel = true;
					// The view model is added to the plot's collection only when no item there has
					// the same ChartId, so charts that came from the collection itself add no
					// duplicates.
					foreach (var chartVm in ViewModel.ChartViewModels)
					{
						if (string.Equals(chartVm.ChartId, viewModel.ChartId))
						{
							addToViewModel = false;
							break;
						}
					}
					if (addToViewModel)
					{
						ViewModel.ChartViewModels.Add(viewModel);
					}

					AddChartToInterface(retChart);

				}

			}
			return retChart;
		}

		protected C GetChart(ChartViewModel viewModel)
		{
			C pc;
			var title = viewModel.ChartId;
			ChartCache.TryGetValue(title, out pc);
			return pc;
		}

		private void AddChartToInterface(C chart)
		{
			// Definitions are reconciled before the chart is added; in direction mode this appends
			// one row or column, keeping the definition count equal to the child count.
			ReconcileRowsAndColumns();
			GridInterface.Children.Add(chart);
			if (ViewModel.IsChartDirectionUsed())
			{
				var assignRowOrColumnProperty = GetGridSettingFunction();
				// The new chart is the last child, so its index is the count minus one. Example:
				// adding a third chart gives index 2, placing it in the third column when
				// horizontal or the third row when vertical.
				var index = GridInterface.Children.Count - 1;
				assignRowOrColumnProperty(chart, index);
			}
			else
			{
				// Without a chart direction, each chart is placed at the row and column given by
				// its own view model.
				Grid.SetRow(chart, chart.ViewModel.ChartRow);
				Grid.SetColumn(chart, chart.ViewModel.ChartColumn);
			}
		}

		private void RemoveChartFromInterface(C chart)
		{
			// The chart leaves SortedCharts before the grid is adjusted, so RemoveFromGrid
			// renumbers and reconciles against the remaining charts only.
			SortedCharts.Remove(chart);
			ChartCache.Remove(chart.ViewModel.ChartId);
			RemoveFromGrid(chart);
		}

		private Action<UIElement, int> GetGridSettingFunction()
		{
			// SetColumn is the fallback, so an unsupported direction is logged and then treated as
			// horizontal.
			Action<UIElement, int> assignRowOrColumnProperty = Grid.SetColumn;
			switch (this.ViewModel.ChartDirection)
			{
				case ChartDirectionality.Horizontal:
					assignRowOrColumnProperty = Grid.SetColumn;
					break;
				case ChartDirectionality.Vertical:
					assignRowOrColumnProperty = Grid.SetRow;
					break;
				default:
					Logger.Error($"Unsupported Chart Directionality: {ViewModel.ChartDirection}");
					break;
			}
			return assignRowOrColumnProperty;
		}

		/// <summary>
		/// When a chart is removed, the grid rows and columns may need to be removed.
		/// </summary>
		private void RemoveFromGrid(UIElement element)
		{
			if (this.ViewModel.IsChartDirectionUsed())
			{
				RemoveRowOrColumn(element);
			}
			else
			{
				// The plot we are removing should have the row and columns set to some index.  Remove the rows and columns starting from the highest index first.
				ReconcileRowsAndColumns();
			}
			// The element is taken out of Children only after RemoveRowOrColumn has read its row
			// or column index.
			GridInterface.Children.Remove(element);
		}

		private void RemoveRowOrColumn(UIElement element)
		{
			switch (ViewModel.ChartDirection)
			{

				case ChartDirectionality.Horizontal:
					var column = Grid.GetColumn(element);
					// Removes the definition at the chart's own column, then
					// AdjustChartGridPositions renumbers the rest by their SortedCharts index.
					// Example: with charts in columns 0, 1 and 2, removing the one in column 1
					// deletes that definition and moves the former column-2 chart to column 1.
					GridInterface.ColumnDefinitions.RemoveAt(column);
					break;
				case ChartDirectionality.Vertical:
					var row = Grid.GetRow(element);
					GridInterface.RowDefinitions.RemoveAt(row);
					break;
				default:
					Logger.Error($"Unsupported Chart Directionality: {ViewModel.ChartDirection}");
					break;
			}

			AdjustChartGridPositions();
		}

		private void AdjustChartGridPositions()
		{
			// Go through the remaining charts and make sure that the positions all match
			for (int i = 0; i < SortedCharts.Count; i++)
			{
				var chart = SortedCharts[i];
				switch (ViewModel.ChartDirection)
				{
					case ChartDirectionality.Horizontal:
						Grid.SetColumn(chart, i);
						break;
					case ChartDirectionality.Vertical:
						Grid.SetRow(chart, i);
						break;
					default:
						Logger.Error($"Unsupported Chart Directionality: {ViewModel.ChartDirection}");
						break;
				}
			}
		}

		/// <summary>
		/// Make sure that there's enough columns and rows.
		/// </summary>
		private void ReconcileRowsAndColumns()
		{
			if (this.ViewModel.IsChartDirectionUsed())
			{
				AddRowOrColumnForChartDirection();
			}
			else
			{
				ReconcileRowsAndColumnsWithCharts();
			}
		}

		private void ReconcileRowsAndColumnsWithCharts()
		{
			ReconcileRowsWithCharts();
			ReconcileColumnsWithCharts();
		}

		private void ReconcileRowsWithCharts()
		{
			// Row count becomes the largest ChartRow plus one, never below 1. Example: ChartRow values 1
			// and 3 with 5 definitions leave 4, removing one from the end.
			int maxRow = 1;
			foreach (var chart in SortedCharts)
			{
				maxRow = Math.Max(maxRow, chart.ViewModel.ChartRow + 1);
			}

			var rows = GridInterface.RowDefinitions;
			int countDiff = maxRow - rows.Count;
			if (countDiff > 0)
			{
				for (int i = 0; i < countDiff; i++)
				{
					AddRowDefinition();
				}
			}
			else if (countDiff < 0)
			{
				for (int i = 0; i < Math.Abs(countDiff); i++)
				{
					rows.RemoveAt(rows.Count - 1);
				}
			}
		}
		private void ReconcileColumnsWithCharts()
		{
			// Mirrors ReconcileRowsWithCharts for columns: the count becomes the largest
			// ChartColumn plus one, at least 1, adding or trimming definitions at the end.
			int maxCol = 1;
			foreach (var chart in SortedCharts)
			{
				maxCol = Math.Max(maxCol, chart.ViewModel.ChartColumn + 1);
			}

			var columns = GridInterface.ColumnDefinitions;
			int countDiff = maxCol - columns.Count;
			if (countDiff > 0)
			{
				for (int i = 0; i < countDiff; i++)
				{
					AddColumnDefinition();
				}
			}
			else if (countDiff < 0)
			{
				for (int i = 0; i < Math.Abs(countDiff); i++)
				{
					columns.RemoveAt(columns.Count - 1);
				}
			}
		}


		private void AddRowOrColumnForChartDirection()
		{
			switch (ViewModel.ChartDirection)
			{
				case ChartDirectionality.Horizontal:
					AddColumnDefinition();
					break;
				case ChartDirectionality.Vertical:
					AddRowDefinition();
					break;
				default:
					Logger.Error($"Unsupported Chart Directionality: {ViewModel.ChartDirection}");
					break;
			}
		}

		private void AddRowDefinition()
		{
			RowDefinition row = new RowDefinition();
			// Each new row follows the plot's ChartHeight, ChartMinHeight and ChartMaxHeight
			// through bindings, so changing those properties later resizes every existing row.
			BindElement(ChartHeightDependencyProperty, RowDefinition.HeightProperty, row);
			BindElement(ChartMinHeightDependencyProperty, RowDefinition.MinHeightProperty, row);
			BindElement(ChartMaxHeightDependencyProperty, RowDefinition.MaxHeightProperty, row);

			GridInterface.RowDefinitions.Add(row);
		}

		private void AddColumnDefinition()
		{
			ColumnDefinition column = new ColumnDefinition();
			// Columns are bound the same way to ChartWidth, ChartMinWidth and ChartMaxWidth.
			BindElement(ChartWidthDependencyProperty, ColumnDefinition.WidthProperty, column);
			BindElement(ChartMinWidthDependencyProperty, ColumnDefinition.MinWidthProperty, column);
			BindElement(ChartMaxWidthDependencyProperty, ColumnDefinition.MaxWidthProperty, column);

			GridInterface.ColumnDefinitions.Add(column);
		}

		private void BindElement(DependencyProperty plotProperty, DependencyProperty defProperty, FrameworkContentElement element)
		{
			// The binding uses the property name as its path with Source set to this plot, not the
			// DataContext, which holds the PlotViewModel.
			Binding heightBinding = new Binding(plotProperty.Name);
			heightBinding.Source = this;
			element.SetBinding(defProperty, heightBinding);
		}
		#endregion

		#region Update Control
		/// <remarks>Recommended to use in a using block to suspend and resume</remarks>
		public IPlotUpdateSuspender SuspendUpdates()
		{
			// Only charts currently in ChartCache are suspended; a chart built after this call is
			// not.
			foreach (C chart in ChartCache.Values)
			{
				chart.SuspendUpdates();
			}
			// The returned suspender wraps this plot; the line-data methods below use it in a
			// using block so their changes are made while charts are suspended.
			return new PlotUpdateSuspender<C>(this);
		}

		public void ResumeUpdates()
		{
			// Resumes every chart in the cache at this moment, which may differ from the set
			// suspended if charts were added or removed in between.
			foreach (C chart in ChartCache.Values)
			{
				chart.ResumeUpdates();
			}
		}
		#endregion

		#region Bulk Updating/Clearing/Saving
		public void ClearLineData()
		{
			// Empties the grid and both collections as ClearAllCharts does, but also clears the
			// controller's registrations and the view model's line data.
			GridInterface.Children.Clear();
			GridInterface.RowDefinitions.Clear();
			GridInterface.ColumnDefinitions.Clear();
			ChartCache.Clear();
			SortedCharts.Clear();

			ChartController.Clear();

			ViewModel.ClearLineData();
		}

		/// <summary>
		/// Used to save the combined chart to an image.
		/// </summary>
		/// <returns></returns>
		public BitmapSource SaveToBitmapSource()
		{
			// Pixel size is ActualWidth and ActualHeight cast to int, so 300.7 becomes 300; at 96
			// DPI one pixel equals one device-independent unit, and Render draws the whole control
			// with every chart in it.
			var renderTargetBitmap = new RenderTargetBitmap((int)ActualWidth, (int)ActualHeight, 96, 96, System.Windows.Media.PixelFormats.Pbgra32);
			renderTargetBitmap.Render(this);
			return renderTargetBitmap;
		}

		[Obsolete("Please use the Plot2DGui's View Model in order to modify the meta data.  This is planned for removal.")]
		public void AddMetaData(IChartMetaData metaData)
		{
			// The metadata and line-data methods from here on only forward to ViewModel; the
			// line-data ones wrap the call in SuspendUpdates.
			ViewModel.AddMetaData(metaData);
		}

		[Obsolete("Please use the Plot2DGui's View Model in order to modify the meta data.  This is planned for removal.")]
		public void RemoveMetaData(IEnumerable<IChartMetaData> metaData)
		{
			ViewModel.RemoveMetaData(metaData);
		}

		[Obsolete("Please use the Plot2DGui's View Model in order to modify the meta data.  This is planned for removal.")]
		public void AddMetaData(IEnumerable<IChartMetaData> metaData)
		{
			ViewModel.AddMetaData(metaData);
		}

		[Obsolete("Please use the Plot2DGui's View Model in order to modify the meta data.  This is planned for removal.")]
		public void SetMetaData(IEnumerable<IChartMetaData> metaData)
		{
			ViewModel.SetMetaData(metaData);
		}

		[Obsolete("Please use the Plot2DGui's View Model in order to modify the line data.  This is planned for removal.")]
		public void SetLineData(IEnumerable<ILineData> list)
		{
			using (SuspendUpdates())
			{
				ViewModel.SetLineData(list);
			}
		}

		[Obsolete("Please use the Plot2DGui's View Model in order to modify the line data.  This is planned for removal.")]
		public void AddLineData(ILineData data)
		{
			using (SuspendUpdates())
			{
				ViewModel.AddLineData(data);
			}
		}
		[Obsolete("Please use the Plot2DGui's View Model in order to modify the line data.  This is planned for removal.")]
		public void AddLineData(IEnumerable<ILineData> data)
		{
			using (SuspendUpdates())
			{
				ViewModel.AddLineData(data);
			}
		}

		[Obsolete("Please use the Plot2DGui's View Model in order to modify the line data.  This is planned for removal.")]
		public void RemoveLineData(ILineData data)
		{
			using (SuspendUpdates())
			{
				ViewModel.RemoveLineData(data);
			}
		}
		[Obsolete("Please use the Plot2DGui's View Model in order to modify the line data.  This is planned for removal.")]
		public void RemoveLineData(IEnumerable<ILineData> data)
		{
			using (SuspendUpdates())
			{
				ViewModel.RemoveLineData(data);
			}
		}

		#endregion
	}
}
