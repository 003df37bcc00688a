/*
 * Keeps a plot's collection of chart view models in step with incoming line data and chart
 * metadata, keyed by chart id. Line series match within a chart by SeriesName, and metadata
 * matches by MetaDataTitle. Batch methods group the input with ChartUtilities.GroupDataById and
 * apply each chart's changes through range calls on its collections. New charts are built through
 * the subclass's BuildChartFromData, and batch methods append them in one range after existing
 * charts have been updated. Removing line data also drops charts left empty, while removing
 * metadata leaves charts in place.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using GARNEMEX.Plotting.Core.Charts;
using GARNEMEX.Plotting.Core.DataModel;
using DataTable = System.Data.DataTable;
using Point = System.Windows.Point;
using DragEventArgs = System.Windows.DragEventArgs;
using MessageBox = System.Windows.MessageBox;
using DataFormats = System.Windows.DataFormats;
using DrawingPoint = System.Drawing.Point;
using DBNull = System.DBNull;
using Image = System.Windows.Controls.Image;
using System.Windows.Annotations;
using System.Windows.Media.Animation;
using System.Windows.Threading;
using System.Collections;
using GARNEMEX.Plotting.Core.Utilities;
using GARNEMEX.Plotting.Core.DataModel.MetaData;
using SciChart.Core.Extensions;
using System.Collections.Concurrent;
using GARNEMEX.CS.Collections;
using GARNEMEX.CS.ViewModels;

namespace GARNEMEX.Plotting.Core.ViewModel
{
    public abstract class PlotViewModel : BaseViewModel
    {
        /// <summary>
        /// Both GetChartFromId and the grouped dictionaries below take the first chart with a
        /// matching id, so a later chart sharing that id is never reached by these methods.
        /// </summary>
        public CustomObservableCollection<ChartViewModel> ChartViewModels { get; } = [];

        /// <summary>
        /// Builds a chart for the given id without adding it anywhere. Every caller here adds the
        /// result to ChartViewModels itself (batch callers after filling its data), so an
        /// implementation that also added it would list the chart twice.
        /// </summary>
        protected abstract ChartViewModel BuildChartFromData(string id);

        #region "Modifiable Plot Properties"

        private Visibility _sharedAxisVisibility = Visibility.Collapsed;
        /// <summary>
        /// Unlike PlotVisibility, this setter and the next two raise the change notification even
        /// when the value is unchanged.
        /// </summary>
        public Visibility SharedAxisVisibility
        {
            get { return _sharedAxisVisibility; }
            set
            {
                _sharedAxisVisibility = value;
                NotifyPropertyChanged();
            }
        }

        private ShareableAxis _sharedAxis = ShareableAxis.Contextual;
        public ShareableAxis SharedAxis
        {
            get { return _sharedAxis; }
            set
            {
                _sharedAxis = value;
                NotifyPropertyChanged();
            }
        }

        private ChartDirectionality _chartDirection = ChartDirectionality.Vertical;
        public ChartDirectionality ChartDirection
        {
            get { return _chartDirection; }
            set
            {
                _chartDirection = value;
                NotifyPropertyChanged();
            }
        }

        private Visibility _plotVisibility;
        public Visibility PlotVisibility
        {
            get { return _plotVisibility; }
            set
            {
                // Skips the notification when the value is the same, so re-setting an unchanged
                // visibility triggers no binding update.
                if (_plotVisibility == value) { return; }
                _plotVisibility = value;
                NotifyPropertyChanged();
            }
        }

        #endregion

        /// <summary>
        /// Reports true when there are no charts. Otherwise the answer comes from the first chart's
        /// IsRowOrColumnIndexInvalid alone, so later charts are not consulted.
        /// </summary>
        public bool IsChartDirectionUsed()
        {
            bool isSet = true;

            if (ChartViewModels.Count > 0)
            {
                isSet = ChartViewModels[0].IsRowOrColumnIndexInvalid();
            }

            return isSet;
        }

        /// <summary>
        /// Scans the charts in order and returns the first whose ChartId equals the id by ordinal
        /// comparison, or null when none does. A null id matches only a chart whose ChartId is
        /// null.
        /// </summary>
        public ChartViewModel GetChartFromId(string chartId)
        {
            ChartViewModel foundChartVM = null;

            foreach (ChartViewModel chartVM in ChartViewModels)
            {
                if (string.Equals(chartId, chartVM.ChartId))
                {
                    foundChartVM = chartVM;
                    break;
                }
            }

            return foundChartVM;
        }

        /// <summary>
        /// Creates and adds the chart when the id is unknown, so the series always lands in a
        /// chart. Unlike UpdateLineData, it adds the series without checking for one with the same
        /// SeriesName.
        /// </summary>
        public void AddLineData(ILineData data)
        {
            ChartViewModel chartViewModel = GetChartFromId(data.ChartName);
            if (chartViewModel == null)
            {
                chartViewModel = BuildChartFromData(data.ChartName);
                ChartViewModels.Add(chartViewModel);
            }

            chartViewModel.LineData.Add(data);
        }

        public void AddLineData(IEnumerable<ILineData> lineData)
        {
            // Existing charts receive their data inside CreateNewChartViewModels, and only the
            // freshly built charts come back to be added here in a single range.
            List<ChartViewModel> newChartViewModels = CreateNewChartViewModels(lineData);
            ChartViewModels.AddRange(newChartViewModels, suppressCollectionChanged: false);
        }

        /// <summary>
        /// Gives each distinct ChartName in the input one chart: the first existing chart with that
        /// id, or a new one from BuildChartFromData. Data is attached to both kinds, but only new
        /// charts are returned and none is added to ChartViewModels here. Example: with chart A
        /// present and input A:s1, B:s2, B:s3, A gets s1, a new B gets s2 and s3, and [B] is
        /// returned.
        /// </summary>
        private List<ChartViewModel> CreateNewChartViewModels(IEnumerable<ILineData> lineData)
        {
            Dictionary<string, List<ILineData>> chartToLineData = ChartUtilities.GroupDataById(lineData, static ad => ad.ChartName);
            Dictionary<string, List<ChartViewModel>> chartVMs = ChartUtilities.GroupDataById(ChartViewModels, static vm => vm.ChartId);
            List<ChartViewModel> newChartVMs = [];

            foreach (var kvp in chartToLineData)
            {
                chartVMs.TryGetValue(kvp.Key, out List<ChartViewModel> foundVMs);
                // foundVMs is null for an unknown id, which makes chartVM null and selects the
                // build branch.
                ChartViewModel chartVM = foundVMs?[0];

                if (chartVM == null)
                {
                    chartVM = BuildChartFromData(kvp.Key);
                    newChartVMs.Add(chartVM);
                }

                chartVM.LineData.AddRange(kvp.Value, suppressCollectionChanged: false);
            }

            return newChartVMs;
        }

        /// <summary>
        /// Replaces the first series in the chart with the same SeriesName, or adds the series when
        /// none matches. An unknown chart id goes through AddLineData, which creates the chart.
        /// </summary>
        public void UpdateLineData(ILineData data)
        {
            ChartViewModel chartViewModel = GetChartFromId(data.ChartName);
            if (chartViewModel == null)
            {
                AddLineData(data);
                return;
            }

            // count ends as the index of the first match, because it is only incremented after a
            // miss. For series [x, y, z] and incoming y, it stops at 1.
            int count = 0;
            bool foundData = false;
            foreach (ILineData line in chartViewModel.LineData)
            {
                if (line.SeriesName == data.SeriesName)
                {
                    foundData = true;
                    break;
                }
                count++;
            }

            if (foundData)
            {
                // Assigning through the indexer keeps the series at its position rather than
                // moving it to the end.
                chartViewModel.LineData[count] = data;
                return;
            }
            chartViewModel.LineData.Add(data);
        }

        /// <summary>
        /// This batch form of UpdateLineData works chart by chart. Matched series are replaced at
        /// their positions in one SetRange, unmatched series are added in one AddRange, and charts
        /// for unknown ids are built and added together at the end.
        /// </summary>
        public void UpdateLineData(IEnumerable<ILineData> lineData)
        {
            Dictionary<string, List<ILineData>> chartToLineData = ChartUtilities.GroupDataById(lineData, static ad => ad.ChartName);
            Dictionary<string, List<ChartViewModel>> chartVMs = ChartUtilities.GroupDataById(ChartViewModels, static vm => vm.ChartId);
            List<ChartViewModel> newChartVMs = [];

            foreach (var kvp in chartToLineData)
            {
                chartVMs.TryGetValue(kvp.Key, out List<ChartViewModel> foundVMs);
                ChartViewModel chartVM = foundVMs?[0];

                // A new chart has nothing to match against, so all of its incoming series are
                // added as they are.
                if (chartVM == null)
                {
                    chartVM = BuildChartFromData(kvp.Key);
                    newChartVMs.Add(chartVM);
                    chartVM.LineData.AddRange(kvp.Value, suppressCollectionChanged: false);
                    continue;
                }

                List<int> indicesToUpdate = [];
                List<ILineData> dataToUpdate = [];
                List<ILineData> dataToAdd = [];

                // Matching runs against LineData as it stood before this batch, because SetRange
                // and AddRange are only called after the loop. Two incoming items with a
                // SeriesName the chart lacks are therefore both queued for adding.
                foreach (ILineData data in kvp.Value)
                {
                    bool foundData = false;
                    int count = 0;
                    foreach (ILineData line in chartVM.LineData)
                    {
                        if (line.SeriesName == data.SeriesName)
                        {
                            foundData = true;
                            break;
                        }
                        count++;
                    }
                    if (foundData)
                    {
                        // indicesToUpdate and dataToUpdate stay parallel, so the nth index
                        // receives the nth item.
                        indicesToUpdate.Add(count);
                        dataToUpdate.Add(data);
                    }
                    else
                    {
                        dataToAdd.Add(data);
                    }
                }

                //update size
                if (indicesToUpdate.Count > 0)
                    chartVM.LineData.SetRange(indicesToUpdate, dataToUpdate, suppressCollectionChanged: false);

                if (dataToAdd.Count > 0)
                    chartVM.LineData.AddRange(dataToAdd, suppressCollectionChanged: false);
            }

            // Charts built in this call are added last, after every existing chart has been
            // updated.
            if (newChartVMs.Count > 0)
                ChartViewModels.AddRange(newChartVMs, suppressCollectionChanged: false);
        }

        /// <summary>
        /// Updates the line data of specific charts. Removes unupdated data points from the charts specified. 
        /// </summary>
        public void UpdateLineDataAndRemoveUnupdated(IEnumerable<ILineData> lineData)
        {
            // existingData is a snapshot taken before any update, so it keeps referring to the
            // original items even after they are replaced.
            HashSet<ILineData> existingData = [];
            HashSet<ILineData> duplicates = [];
            List<ILineData> toUpdate = [];

            IEnumerable<ILineData> dataToRemove;
            // lineData is enumerated here and again in the loop below, so a lazily produced
            // sequence must yield the same items both times.
            HashSet<string> specifiedChartIds = new HashSet<string>(lineData.Select(static d => d.ChartName));

            //find all existing data points already in the specified charts
            foreach (ChartViewModel chart in ChartViewModels)
            {
                // Only charts named in the input are scanned, so charts the call does not mention
                // keep all their series.
                if (!specifiedChartIds.Contains(chart.ChartId))
                {
                    continue;
                }

                foreach (ILineData data in chart.LineData)
                {
                    existingData.Add(data);
                }
            }

            //find duplicates from update list
            //We do this so that the duplicate charts (as chart of same id is already there) are never removed
            foreach (ILineData data in lineData)
            {
                if (GetChartFromId(data.ChartName) != null)
                {
                    // Matches on SeriesName across the snapshot of the specified charts and takes
                    // the first hit, so one incoming item protects at most one existing item.
                    foreach (ILineData extData in existingData)
                    {
                        if (extData.SeriesName == data.SeriesName)
                        {
                            duplicates.Add(extData);
                            break;
                        }
                    }
                }
                // Every incoming item is forwarded whether or not it matched, so UpdateLineData
                // adds unmatched series and builds charts for unknown ids.
                toUpdate.Add(data);
            }

            //update all charts with this new data
            UpdateLineData(toUpdate);

            //remove unupdated data by taking the list given - inital list (these correspond to all data points that should not be updated)
            dataToRemove = existingData.Except(duplicates);
            // Runs after the update. Example: chart C holds s1 and s2 and the input is a new s1
            // for C. The old s1 is protected and replaced in place, and s2 is removed, leaving C
            // with the new s1. A chart emptied this way is dropped by RemoveLineData.
            RemoveLineData(dataToRemove);
        }

        /// <summary>
        /// Makes the chart list mirror the input: charts for new ids are built, existing charts get
        /// their line data through Set, and any chart whose id is absent from the input is removed
        /// from ChartViewModels. Example: with charts A and B and input for B and C, C is built, B
        /// is set and A is removed. An empty input removes every chart.
        /// </summary>
        public void SetLineData(IEnumerable<ILineData> lineData)
        {
            Dictionary<string, List<ILineData>> dataToUpdate = ChartUtilities.GroupDataById(lineData, static data => data.ChartName);
            Dictionary<string, List<ChartViewModel>> chartsToUpdate = ChartUtilities.GroupDataById(ChartViewModels, static chart => chart.ChartId);
            List<string> chartIdsToClear = [];  // chart Ids for charts that need to be cleared.
            List<string> newCharts = [];        // chart Ids for charts that need to be created.
            List<string> existingCharts = [];   // chart Ids for charts that need to be updated.

            foreach (string chartId in dataToUpdate.Keys)
            {
                if (chartsToUpdate.ContainsKey(chartId))
                {
                    existingCharts.Add(chartId); // if the chart id is in both the data to update as well as the current charts, add it to the list.
                }
                else
                {
                    newCharts.Add(chartId);
                }
            }

            foreach (string chartId in chartsToUpdate.Keys)
            {
                if (!dataToUpdate.ContainsKey(chartId))
                {
                    chartIdsToClear.Add(chartId);
                }
            }

            // create the new charts
            List<ChartViewModel> newChartVMs = [];
            foreach (string chartId in newCharts)
            {
                // Each call sees a single id that has no chart yet, so it builds and returns
                // exactly one chart.
                newChartVMs.AddRange(CreateNewChartViewModels(dataToUpdate[chartId]));
            }
            ChartViewModels.AddRange(newChartVMs, suppressCollectionChanged: false);

            // update the charts with current data
            foreach (string existingChart in existingCharts)
            {
                // GetChartFromId cannot return null here, because the id was found among the
                // current charts and nothing has been removed since.
                GetChartFromId(existingChart).LineData.Set(dataToUpdate[existingChart], suppressCollectionChanged: false);
            }

            // remove the unspecified charts
            List<ChartViewModel> toClear = chartIdsToClear.Select(chartId => GetChartFromId(chartId)).ToList();
            // These charts are removed whole, not emptied. Because GetChartFromId returns the
            // first match, only the first chart for each id is removed.
            ChartViewModels.RemoveRange(toClear, suppressCollectionChanged: false);
        }

        /// <summary>
        /// Removes series chart by chart, skipping ids that have no chart. Charts left with no
        /// series are then removed together in one range after all removals.
        /// </summary>
        public void RemoveLineData(IEnumerable<ILineData> lineData)
        {
            Dictionary<string, List<ILineData>> chartToLineData = ChartUtilities.GroupDataById(lineData, static ad => ad.ChartName);
            Dictionary<string, List<ChartViewModel>> chartVMs = ChartUtilities.GroupDataById(ChartViewModels, static vm => vm.ChartId);

            List<ChartViewModel> chartsToClear = [];
            foreach (var kvp in chartToLineData)
            {
                chartVMs.TryGetValue(kvp.Key, out List<ChartViewModel> foundVMs);
                ChartViewModel chartVM = foundVMs?[0];

                chartVM?.LineData.RemoveRange(kvp.Value, suppressCollectionChanged: false);

                if (chartVM is not null && chartVM.LineData.IsEmpty()) 
                {
                    chartsToClear.Add(chartVM);
                }
            }

            if (chartsToClear.Count > 0)
                ChartViewModels.RemoveRange(chartsToClear, suppressCollectionChanged: false);
        }

        /// <summary>
        /// Does nothing for an unknown chart id. Once the chart's last series is gone, the chart
        /// itself is removed from ChartViewModels.
        /// </summary>
        public void RemoveLineData(ILineData lineData)
        {
            ChartViewModel chartViewModel = GetChartFromId(lineData.ChartName);
            if (chartViewModel != null)
            {
                chartViewModel.LineData.Remove(lineData);
            }

            //remove chart if empty
            if (chartViewModel is not null && chartViewModel.LineData.IsEmpty())
            {
                ChartViewModels.Remove(chartViewModel);
            }
        }

        /// <summary>
        /// Drops the charts themselves, not just their series, unlike ClearMetaData, which keeps
        /// every chart.
        /// </summary>
        public void ClearLineData()
        {
            ChartViewModels.Clear();
        }

        #region Meta Data
        /// <summary>
        /// Replaces the first metadata entry with the same MetaDataTitle, or adds one. For an
        /// unknown chart it defers to AddMetaData, which ignores it, so unlike UpdateLineData no
        /// chart is created.
        /// </summary>
        public void UpdateMetaData(IChartMetaData data)
        {
            ChartViewModel chartViewModel = GetChartFromId(data.ChartName);
            if (chartViewModel == null)
            {
                AddMetaData(data);
                return;
            }

            int count = 0;
            bool foundData = false;
            foreach (IChartMetaData metaData in chartViewModel.MetaData)
            {
                if (metaData.MetaDataTitle == data.MetaDataTitle)
                {
                    foundData = true;
                    break;
                }
                count++;
            }

            if (foundData)
            {
                chartViewModel.MetaData[count] = data;
                return;
            }
            chartViewModel.MetaData.Add(data);
        }

        /// <summary>
        /// This batch form matches on MetaDataTitle. Unlike the single-item UpdateMetaData, it
        /// builds a chart for an unknown id and adds it to ChartViewModels, carrying only this
        /// metadata.
        /// </summary>
        public void UpdateMetaData(IEnumerable<IChartMetaData> metaData)
        {
            Dictionary<string, List<IChartMetaData>> chartToMetaData = ChartUtilities.GroupDataById(metaData, static ad => ad.ChartName);
            Dictionary<string, List<ChartViewModel>> chartVMs = ChartUtilities.GroupDataById(ChartViewModels, static vm => vm.ChartId);

            List<ChartViewModel> newChartVMs = [];

            foreach (var kvp in chartToMetaData)
            {
                chartVMs.TryGetValue(kvp.Key, out List<ChartViewModel> foundVMs);
                ChartViewModel chartVM = foundVMs?[0];

                if (chartVM == null)
                {
                    chartVM = BuildChartFromData(kvp.Key);
                    newChartVMs.Add(chartVM);
                    chartVM.MetaData.AddRange(kvp.Value, suppressCollectionChanged: false);
                    continue;
                }

                List<int> indicesToUpdate = [];
                List<IChartMetaData> dataToUpdate = [];
                List<IChartMetaData> dataToAdd = [];

                // As with line data, matching sees the metadata from before this batch, because
                // SetRange and AddRange run after the loop.
                foreach (IChartMetaData data in kvp.Value)
                {
                    bool foundData = false;
                    int count = 0;
                    foreach (IChartMetaData line in chartVM.MetaData)
                    {
                        if (line.MetaDataTitle == data.MetaDataTitle)
                        {
                            foundData = true;
                            break;
                        }
                        count++;
                    }
                    if (foundData)
                    {
                        indicesToUpdate.Add(count);
                        dataToUpdate.Add(data);
                    }
                    else
                    {
                        dataToAdd.Add(data);
                    }
                }

                //update size
                if (indicesToUpdate.Count > 0)
                    chartVM.MetaData.SetRange(indicesToUpdate, dataToUpdate, suppressCollectionChanged: false);

                if (dataToAdd.Count > 0)
                    chartVM.MetaData.AddRange(dataToAdd, suppressCollectionChanged: false);
            }

            if (newChartVMs.Count > 0)
                ChartViewModels.AddRange(newChartVMs, suppressCollectionChanged: false);
        }

        /// <summary>
        /// Updates the metadata of specific charts. Removes unupdated metadata from the charts specified.
        /// </summary>
        public void UpdateMetaDataAndRemoveUnupdated(IEnumerable<IChartMetaData> metaData)
        {
            // Follows the same snapshot, protect, update and remove sequence as
            // UpdateLineDataAndRemoveUnupdated, keyed on MetaDataTitle. Entries are matched across
            // all named charts, and only the first match for each incoming item is protected.
            HashSet<IChartMetaData> existingData = [];
            HashSet<IChartMetaData> duplicates = [];
            List<IChartMetaData> toUpdate = [];

            IEnumerable<IChartMetaData> dataToRemove;
            // metaData is enumerated here and again below, so a lazy sequence must yield the same
            // items both times.
            HashSet<string> specifiedChartIds = new HashSet<string>(metaData.Select(static d => d.ChartName));

            //find all existing data points already in the specified charts
            foreach (ChartViewModel chart in ChartViewModels)
            {
                if (!specifiedChartIds.Contains(chart.ChartId))
                {
                    continue;
                }

                foreach (IChartMetaData data in chart.MetaData)
                {
                    existingData.Add(data);
                }
            }

            //find duplicates from update list
            //We do this so that the duplicate charts (as chart of same id is already there) are never removed
            foreach (IChartMetaData data in metaData)
            {
                // Items for a chart that does not exist yet are not matched, so they cannot
                // protect a same-titled entry in another named chart.
                if (GetChartFromId(data.ChartName) != null)
                {
                    foreach (IChartMetaData extData in existingData)
                    {
                        if (extData.MetaDataTitle == data.MetaDataTitle)
                        {
                            duplicates.Add(extData);
                            break;
                        }
                    }
                }
                toUpdate.Add(data);
            }

            //update all charts with this new data
            UpdateMetaData(toUpdate);

            //remove unupdated data by taking the list given - inital list (these correspond to all data points that should not be updated)
            dataToRemove = existingData.Except(duplicates);
            // RemoveMetaData leaves charts in place even when their metadata ends up empty, unlike
            // the line data path.
            RemoveMetaData(dataToRemove);
        }

        /// <summary>
        /// Metadata whose chart does not exist is silently ignored.
        /// </summary>
        public void AddMetaData(IChartMetaData metaData)
        {
            ChartViewModel chartViewModel = GetChartFromId(metaData.ChartName);
            if (chartViewModel == null)
            {
                return;
            }

            chartViewModel.MetaData.Add(metaData);
        }

        /// <summary>
        /// Groups by chart id, and groups for unknown ids are skipped rather than creating charts.
        /// </summary>
        public void AddMetaData(IEnumerable<IChartMetaData> metaData)
        {
            Dictionary<string, List<IChartMetaData>> chartToMetaData = ChartUtilities.GroupDataById(metaData, static ad => ad.ChartName);
            Dictionary<string, List<ChartViewModel>> chartVMs = ChartUtilities.GroupDataById(ChartViewModels, static vm => vm.ChartId);

            foreach (var kvp in chartToMetaData)
            {
                chartVMs.TryGetValue(kvp.Key, out List<ChartViewModel> foundVMs);
                ChartViewModel chartVM = foundVMs?[0];

                // No chart is built here, so metadata for an unknown id is dropped.
                if (chartVM == null)
                {
                    continue;
                }

                chartVM.MetaData.AddRange(kvp.Value, suppressCollectionChanged: false);
            }
        }

        /// <summary>
        /// Does nothing when the chart is unknown, and the chart is kept even if this empties its
        /// metadata.
        /// </summary>
        public void RemoveMetaData(IChartMetaData metaData)
        {
            ChartViewModel chartViewModel = GetChartFromId(metaData.ChartName);
            if (chartViewModel == null)
            {
                return;
            }

            chartViewModel.MetaData.Remove(metaData);
        }

        /// <summary>
        /// Removes each chart's entries in one range. Unknown ids are skipped, and no chart is
        /// removed.
        /// </summary>
        public void RemoveMetaData(IEnumerable<IChartMetaData> metaData)
        {
            Dictionary<string, List<IChartMetaData>> chartToMetaData = ChartUtilities.GroupDataById(metaData, static ad => ad.ChartName);
            Dictionary<string, List<ChartViewModel>> chartVMs = ChartUtilities.GroupDataById(ChartViewModels, static vm => vm.ChartId);

            foreach (var kvp in chartToMetaData)
            {
                chartVMs.TryGetValue(kvp.Key, out List<ChartViewModel> foundVMs);
                ChartViewModel chartVM = foundVMs?[0];

                if (chartVM == null)
                {
                    continue;
                }

                chartVM.MetaData.RemoveRange(kvp.Value, suppressCollectionChanged: false);
            }
        }

        /// <summary>
        /// Clears every chart's metadata before adding, so charts missing from the input end with
        /// none. Entries for unknown ids are dropped, because AddMetaData skips them.
        /// </summary>
        public void SetMetaData(IEnumerable<IChartMetaData> metaData)
        {
            ClearMetaData();
            AddMetaData(metaData);
        }

        /// <summary>
        /// Empties each chart's MetaData through ChartUtilities.ClearData while keeping the charts
        /// and their line data.
        /// </summary>
        public void ClearMetaData() 
        {
            ChartUtilities.ClearData(ChartViewModels, vm => vm.MetaData);
        }

        #endregion
    }
}
