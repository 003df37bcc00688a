/*
 * Declares static methods returning a TimeSeries built from other series; each throws
 * NotImplementedException when called.
 */
using System;
using System.Collections.Generic;

namespace Geospatial.PairedData
{
    public class TimeSeriesCollection
    {
        public static TimeSeries Combine() { throw new NotImplementedException(); }

        public static TimeSeries McCormickMerge(IList<TimeSeries> gauges)
        {
            throw new NotImplementedException();
        }
    }
}
