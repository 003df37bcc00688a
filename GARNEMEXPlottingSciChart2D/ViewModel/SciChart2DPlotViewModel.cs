using System.Collections.Generic;
using System.Linq;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.Core.Utilities;
using GARNEMEX.Plotting.Core.ViewModel;


namespace GARNEMEX.Plotting.SciChart2D.ViewModel
{
    /// <summary>
    /// SciChart2D implementation for plot view model
    /// </summary>
    public class SciChart2DPlotViewModel : PlotViewModel
    {
        private bool _zoomToExtentsOnDataChange;

        /// <summary>
        /// Whether to automatically zoom to extents on data change
        /// </summary>
        public bool ZoomToExtentsOnDataChange
        {
            get => _zoomToExtentsOnDataChange;
            set
            {
                // An unchanged value raises no notice.
                if (_zoomToExtentsOnDataChange == value)
                {
                    return;
                }

                _zoomToExtentsOnDataChange = value;
                NotifyPropertyChanged(nameof(ZoomToExtentsOnDataChange));
            }
        }


        /// <summary>
        /// Default SciChart2DPlotViewModel constructor
        /// </summary>
        public SciChart2DPlotViewModel() { }

        /// <summary>
        /// Optional arg constructor
        /// </summary>
        /// <param name="charts">List of charts to start off with</param>
        public SciChart2DPlotViewModel(IEnumerable<ChartViewModel> charts)
        {
            ChartViewModels.AddRange(charts, true);
        }

        /// <summary>
        /// Builds a <see cref="ChartViewModel"/> based on Data
        /// </summary>
        /// <param name="data">input data to base the new chartViewModel off of</param>
        /// <returns>The created chart View Model</returns>
        protected override ChartViewModel BuildChartFromData(string data)
        {
            // The string becomes the new chart's id.
            return new SciChart2DChartViewModel(data);
        }

        /// <summary>
        /// Add an annotation 
        /// </summary>
        /// <param name="annotationData">the annotation to add</param>
        public void AddAnnotationData(IAnnotationData annotationData)
        {
            // If the named chart is missing or is not a SciChart2D chart, the annotation is
            // dropped without error.
            if (!(GetChartFromId(annotationData.ChartName) is SciChart2DChartViewModel chartViewModel)) return;
            chartViewModel.AnnotationData.Add(annotationData);
        }

        /// <summary>
        /// Adds annotation data to the charts named by each annotation.
        /// </summary>
        /// <param name="annotationData">annotation data objects being added to their charts</param>
        public void AddAnnotationData(IEnumerable<IAnnotationData> annotationData)
        {
            // Grouping by chart name lets each chart take all of its annotations in a single
            // AddRange.
            var seriesMap = ChartUtilities.GroupDataById(annotationData, ad => ad.ChartName);
            var chartMap = ChartUtilities.GroupDataById(ChartViewModels, vm => vm.ChartId);

            foreach (var seriesPair in seriesMap)
            {
                // When several charts share an id, only the first one gets the annotations; groups
                // naming no chart are skipped.
                chartMap.TryGetValue(seriesPair.Key, out var vms); //vm may be null if a pair couldn't be found

                (vms?[0] as SciChart2DChartViewModel)?.AnnotationData.AddRange(seriesPair.Value, true);
            }
        }

        /// <summary>
        /// Removes annotation from the specified charts
        /// </summary>
        /// <param name="annotationData">the annotation to remove</param>
        public void RemoveAnnotationData(IAnnotationData annotationData)
        {
            if (!(GetChartFromId(annotationData.ChartName) is SciChart2DChartViewModel chartViewModel)) return;
            chartViewModel.AnnotationData.Remove(annotationData);
        }

        /// <summary>
        /// Removes annotation from the specified charts
        /// </summary>
        /// <param name="annotationData">annotations to remove from their charts</param>
        public void RemoveAnnotationData(IEnumerable<IAnnotationData> annotationData)
        {
            // Grouping by chart name means one RemoveRange per chart, with the same first-match
            // and missing-chart rules as in AddAnnotationData.
            var seriesMap = ChartUtilities.GroupDataById(annotationData, ad => ad.ChartName);
            var chartMap = ChartUtilities.GroupDataById(ChartViewModels, vm => vm.ChartId);

            foreach (var seriesPair in seriesMap)
            {
                chartMap.TryGetValue(seriesPair.Key, out var vms); //vm may be null if a pair couldn't be found

                (vms?[0] as SciChart2DChartViewModel)?.AnnotationData.RemoveRange(seriesPair.Value, true);
            }
        }

        /// <summary>
        /// Sets annotation data to only the specified charts
        /// </summary>
        /// <param name="annotationData">annotations to place on their charts</param>
        public void SetAnnotationData(IEnumerable<IAnnotationData> annotationData)
        {
            // All charts are cleared first, so charts not named in annotationData end up with no
            // annotations.
            ClearAnnotationData();
            AddAnnotationData(annotationData);
        }

        /// <summary>
        /// Clears annotation data from all charts
        /// </summary>
        public void ClearAnnotationData()
        {
            // Only SciChart2D charts are cleared, because only they hold AnnotationData.
            ChartUtilities.ClearData(ChartViewModels.OfType<SciChart2DChartViewModel>(), vm => vm.AnnotationData);
        }
    }
}
