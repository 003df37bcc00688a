using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using GARNEMEX.Plotting.Core.Charts.ChartAxis;
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.Core.DataModel.MetaData;
using GARNEMEX.Plotting.Core.ViewModel;

namespace GARNEMEX.Plotting.Core.Charts
{
    /// <summary>
    /// Abstract Chart user control that provides synchronization between the view and view model on property changes.
    /// </summary>
    public abstract class AbstractChart : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// View model associated with the chart.
        /// </summary>
        public ChartViewModel ViewModel { get; private set; }

        /// <summary>
        /// The axis provider for the chart.
        /// </summary>
        public abstract IChartAxisProvider AxisProvider { get; }

        /// <summary>
        /// The plot context for the chart. 
        /// This controls how right-click menus are built for the chart and its various features.
        /// </summary>
        public abstract IPlotContext PlotContextProvider { get; set; }

        public abstract void SetVerticalMouseEventGroup(string guid);


        /// <summary>
        /// Event handler for property on chart view model changes.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;


        protected abstract ChartViewModel BuildDefaultChartViewModel();
        #region Data Treatment and Updating

        /// <summary>
        /// Clears all data and metadata off of the chart.
        /// </summary>
        protected abstract void ClearChart();

        /// <summary>
        /// Removes the provided collection of lines from the chart data.
        /// </summary>
        /// <param name="lineData"></param>
        protected abstract void LineDataRemoved(IList<ILineData> lineData);

        /// <summary>
        /// Adds the provided collection of lines to the chart data.
        /// </summary>
        /// <param name="lineData"></param>
        protected abstract void LineDataAdded(IList<ILineData> lineData);

        /// <summary>
        /// Resets all data lines to those provided in the collection.
        /// </summary>
        /// <param name="lineData"></param>
        protected abstract void LineDataReset(IList<ILineData> lineData);

        /// <summary>
        /// Removes the provided collection of annotations from the chart data.
        /// </summary>
        /// <param name="metaData"></param>
        protected abstract void MetaDataRemoved(IList<IChartMetaData> metaData);

        /// <summary>
        /// Adds the provided collection of annotations to the chart data.
        /// </summary>
        /// <param name="metaData"></param>
        protected abstract void MetaDataAdded(IList<IChartMetaData> metaData);

        /// <summary>
        /// Clears all metadata off of the chart.
        /// </summary>
        protected abstract void ClearMetaData();
        public abstract void ResumeUpdates();
        public abstract void SuspendUpdates();

        #endregion

        public abstract void SetVerticalChartGroup(string group);
        public abstract void SetHorizontalChartGroup(string group);

        /// <summary>
        /// Sets the view model (and therefor carries the underlining data) of the object. Resets all data,
        /// checks if new model is null and remove dependencies if not, and attaches listeners on the new model
        /// and transfers lines and annotations from new model to view.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // remove listeners from old view model
            if (e.NewValue is ChartViewModel model)
            {
                // first remove the listeners from the previous model if not null
                DetachViewModel();

                ViewModel = model;
                AddViewModelListeners(ViewModel);
                // ViewModel is assigned and listeners attached before replotting, because the
                // update reads ViewModel.
                UpdateChartAfterViewModelChange();
            }
            else if (e.NewValue != null)
            {
                // A DataContext that is not a ChartViewModel is reported on standard error, and
                // the chart is emptied.
                System.Console.Error.WriteLine($"Unsupported chart view model for {this.GetType().Name}: {e.NewValue.GetType().Name}");
                ClearChart();
                DetachViewModel();
            }
            else
            {
                // A null DataContext leaves the chart empty.
                ClearChart();
                DetachViewModel();
            }
        }

        private void DetachViewModel()
        {
            if (ViewModel != null)
            {
                RemoveViewModelListeners(ViewModel);
                ViewModel = null;
            }
        }

        protected AbstractChart()
        {
            // DataContextChanged also fires when the DataContext is inherited from a parent
            // element, so the chart follows whichever model reaches it.
            DataContextChanged += OnDataContextChanged;
        }

        /// <summary>
        /// Resets the listeners for the chart to the active view model, and replots all data given.
        /// </summary>
        protected virtual void UpdateChartAfterViewModelChange()
        {
            // Clear first so lines and annotations from the previous model do not remain on the
            // chart.
            ClearChart();
            // The view model's collections are passed directly here rather than copied.
            LineDataAdded(ViewModel.LineData);
            MetaDataAdded(ViewModel.MetaData);
        }

        /// <summary>
        /// Overrides should call the base method so the collection handlers stay attached, and
        /// RemoveViewModelListeners must detach exactly what is attached here.
        /// </summary>
        protected virtual void AddViewModelListeners(ChartViewModel vm)
        {
            vm.LineData.CollectionChanged += LineDataCollectionChanged;
            vm.MetaData.CollectionChanged += MetaDataCollectionChanged;
        }

        /// <summary>
        /// Must mirror AddViewModelListeners; a handler left attached keeps the old model driving
        /// this chart.
        /// </summary>
        protected virtual void RemoveViewModelListeners(ChartViewModel vm)
        {
            vm.LineData.CollectionChanged -= LineDataCollectionChanged;
            vm.MetaData.CollectionChanged -= MetaDataCollectionChanged;
        }

        /// <summary>
        /// Adds or removes lines from the chart under certain change events fired on the view model.
        /// </summary>
        private void LineDataCollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            switch (e.Action)
            {
                case System.Collections.Specialized.NotifyCollectionChangedAction.Add:
                    // OfType drops entries that are not ILineData, and ToList hands the override
                    // its own list, separate from the event's item list.
                    LineDataAdded(e.NewItems.OfType<ILineData>().ToList());
                    break;
                case System.Collections.Specialized.NotifyCollectionChangedAction.Remove:
                    LineDataRemoved(e.OldItems.OfType<ILineData>().ToList());
                    break;
                case System.Collections.Specialized.NotifyCollectionChangedAction.Replace:
                    // Replace is handled as an add of the new items followed by a remove of the
                    // old ones, so overrides receive the two calls in that order.
                    LineDataAdded(e.NewItems.OfType<ILineData>().ToList());
                    LineDataRemoved(e.OldItems.OfType<ILineData>().ToList());
                    break;
                case System.Collections.Specialized.NotifyCollectionChangedAction.Reset:
                    // A Reset event carries no item lists, so the whole line set is re-read from
                    // the view model and handed to LineDataReset.
                    LineDataReset(ViewModel.LineData);
                    break;
                // Move and any other action are ignored, so reordering the collection does not
                // change the chart.
                default:
                    break;
            }
        }

        /// <summary>
        /// Adds or removes metaData from the chart under certain change events fired on the view model.
        /// </summary>
        private void MetaDataCollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            switch (e.Action)
            {
                case System.Collections.Specialized.NotifyCollectionChangedAction.Add:
                    MetaDataAdded(e.NewItems.OfType<IChartMetaData>().ToList());
                    break;
                case System.Collections.Specialized.NotifyCollectionChangedAction.Remove:
                    MetaDataRemoved(e.OldItems.OfType<IChartMetaData>().ToList());
                    break;
                case System.Collections.Specialized.NotifyCollectionChangedAction.Replace:
                    MetaDataAdded(e.NewItems.OfType<IChartMetaData>().ToList());
                    MetaDataRemoved(e.OldItems.OfType<IChartMetaData>().ToList());
                    break;
                case System.Collections.Specialized.NotifyCollectionChangedAction.Reset:
                    // There is no metadata reset hook, so a Reset clears every annotation and
                    // re-adds the view model's full collection.
                    ClearMetaData();
                    MetaDataAdded(ViewModel.MetaData);
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Notify that a property has changed for data binding to update proper chart or viewmodel parameters.
        /// </summary>
        /// <param name="propertyName"></param>
        protected void NotifyPropertyChanged([CallerMemberName] string propertyName = null)
        {
            // With no subscribers, nothing is raised, and CallerMemberName supplies the calling
            // member's name when none is given.
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }

}
