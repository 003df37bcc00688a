/*
 * Keeps one static registry for each TDataSeries/TRenderableSeries pair, mapping a line-data type
 * to the factory that builds and updates its series. Every call finds the factory from the runtime
 * type of the ILineData. It tries an exact match first, then the first registered base class or
 * interface that type fits. With no match, builds return default and updates do nothing.
 */
using System;
using System.Collections.Generic;

using GARNEMEX.Plotting.Core.DataModel;

namespace GARNEMEX.Plotting.Core.Services
{
    /// <summary>
    /// A service for initializing data series, and then building a renderable series out of it.
    /// </summary>
    /// <typeparam name="TDataSeries"></typeparam>
    /// <typeparam name="TRenderableSeries"></typeparam>
    public static class ChartRendererService<TDataSeries, TRenderableSeries>
    {
        private static readonly Dictionary<Type, IChartRendererFactory<TDataSeries, TRenderableSeries>> SeriesFactories = new();

        public static void RegisterService(IChartRendererFactory<TDataSeries, TRenderableSeries> factory, Type type)
        {
            // Dictionary.Add throws ArgumentException if the same type is registered twice.
            SeriesFactories.Add(type, factory);
        }

        public static TDataSeries BuildDataSeries(ILineData lineData)
        {
            var factory = FindAbstractSeriesFactory(lineData);
            return factory != null ? factory.CreateDataSeries(lineData) : default;
        }

        public static TRenderableSeries BuildRenderableSeries(ILineData lineData)
        {
            var factory = FindAbstractSeriesFactory(lineData);
            return factory != null ? factory.CreateRenderableSeries(lineData) : default;
        }

        private static IChartRendererFactory<TDataSeries, TRenderableSeries> FindAbstractSeriesFactory(ILineData lineData)
        {
            var typeToGet = lineData.GetType();
            if (!SeriesFactories.TryGetValue(typeToGet, out var factory))
            {
                // When several registered types fit, the one found first in dictionary enumeration
                // wins, not the most specific one.
                foreach (var item in SeriesFactories)
                {
                    var type = item.Key;
                    // IsAssignableFrom also accepts interfaces that the runtime type implements.
                    if (typeToGet.IsSubclassOf(type) || type.IsAssignableFrom(typeToGet))
                    {
                        factory = item.Value;
                        break;
                    }
                }
            }
            return factory;
        }

        public static bool CanUpdateRenderSeries(TRenderableSeries renderSeries, ILineData lineData)
        {
            // Comparing to true turns a missing factory, where the result is null, into false.
            return FindAbstractSeriesFactory(lineData)?.CanUpdateRenderableSeries(renderSeries, lineData) == true;
        }

        public static void UpdateRenderSeries(TRenderableSeries renderSeries, ILineData lineData)
        {
            FindAbstractSeriesFactory(lineData)?.UpdateRenderableSeries(renderSeries, lineData);
        }
    }
}
