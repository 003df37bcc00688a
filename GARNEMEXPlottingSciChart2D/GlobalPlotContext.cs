/*
 * Presents a whole Plot2DGui to context menu items, not any one chart. Lines and metadata are
 * collected from every non-null chart in sorted order, and bitmap export is handed to the GUI. The
 * menu options share the GUI's state controller, so toggles made here change the live plot.
 */
using GARNEMEX.Plotting.Core.Charts;
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.Core.DataModel.MetaData;
using GARNEMEX.Plotting.SciChart2D.Charts;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media.Imaging;

namespace GARNEMEX.Plotting.SciChart2D
{
    /// <summary>
    /// Global Plot Context, applied to non Individual plot context menu items
    /// </summary>
    internal class GlobalPlotContext : IPlotContext, IChartProvider<Chart2D>
    {
        private readonly Plot2DGui _gui;

        /// <summary>
        /// Rebuilt on every get from each chart's LineData, so callers receive a new list each
        /// time.
        /// </summary>
        public List<LineData> ChartLines => _gui.LineData;

        public IChartProvider<AbstractChart> ChartProvider { get; }

        public IContextMenuOptions ContextMenuOptions { get; }
        /// <summary>
        /// Each access calls GetSortedCharts, which copies the sorted charts into a new list and
        /// drops null entries.
        /// </summary>
        public IEnumerable<Chart2D> SortedChartList => _gui.GetSortedCharts();
        public List<IChartMetaData> MetaData
        {
            get
            {
                var returnList = new List<IChartMetaData>();
                // Metadata is concatenated in chart order. For example, charts A and B with two
                // and three entries give A's two and then B's three. With no charts the list is
                // empty.
                foreach (var chart in SortedChartList)
                {
                    returnList.AddRange(chart.ViewModel.MetaData);

                }
                return returnList;
            }
        }

        public GlobalPlotContext(Plot2DGui gui)
        {
            ChartProvider = this;
            // Reads gui.StateController, so the GUI's ChartController must already be set when
            // this constructor runs.
            ContextMenuOptions = new Plot2DContextMenuOptions(gui.StateController);
            _gui = gui;
        }

        /// <summary>
        /// Save the plot to a Bitmap Source
        /// </summary>
        /// <returns>The bitmap source with the data from the plot</returns>
        public BitmapSource SaveToBitmapSource()
        {
            return _gui.SaveToBitmapSource();
        }
    }
}
