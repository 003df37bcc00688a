/*
 * Holds generic helpers for clearing per-item lists and bucketing items by a string key, plus a
 * disposable that resumes a plot's updates when disposed.
 */
using System;
using System.Collections.Generic;
using GARNEMEX.Plotting.Core.Charts;
using SciChart.Charting.Visuals;
using GARNEMEX.Plotting.Core.DataModel;
using System.Windows;
using System.Collections;
using SciChart.Data.Model;
using System.Windows.Controls;
using NLog;

namespace GARNEMEX.Plotting.Core.Utilities
{
    public static class ChartUtilities
    {
        /// <summary>
        /// Clears the list the getter returns for each item, and an empty sequence does nothing.
        /// </summary>
        public static void ClearData<T, K>(IEnumerable<T> value, Func<T, IList<K>> getter)
        {
            foreach (T v in value)
            {
                getter(v).Clear();
            }
        }

        /// <summary>
        /// Buckets items in input order, so keys A, B, A on items 1, 2, 3 give A: [1, 3] and B:
        /// [2]. A null key throws, because Dictionary rejects null keys.
        /// </summary>
        public static Dictionary<string, List<T>> GroupDataById<T>(IEnumerable<T> data, Func<T, string> idRetriever)
        {
            Dictionary<string, List<T>> result = [];

            List<T> foundItems;
            foreach (T d in data)
            {
                string id = idRetriever(d);
                if (!result.TryGetValue(id, out foundItems))
                {
                    foundItems = [];
                    result[id] = foundItems;
                }
                foundItems.Add(d);
            }

            return result;
        }
    }

    internal sealed class PlotUpdateSuspender<C> : IPlotUpdateSuspender, IDisposable where C : AbstractChart
    {
        private readonly AbstractPlot<C> _plot;

        public PlotUpdateSuspender(AbstractPlot<C> plot)
        {
            _plot = plot;
        }

        /// <summary>
        /// Resumes the plot given at construction, so a using block around the work resumes it even
        /// if the body throws.
        /// </summary>
        public void Dispose()
        {
            _plot.ResumeUpdates();
        }
    }
}
