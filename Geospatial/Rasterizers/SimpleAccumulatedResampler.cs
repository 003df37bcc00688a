using System;
using System.Collections.Generic;
using Geospatial.PairedData;
using Geospatial.Vectors;

namespace Geospatial.Rasterizers
{
    /// <summary>
    /// A GageResampler tuned for ATS. 
    /// </summary>
    public class SimpleAccumulatedResampler : GaugedAccumulatedResampler
    {
        /// <param name="gauges">The full set of all gauges that will be interpolated from. This is the full, unbounded list of all gauges which
        /// will be used for Two Ring interpolation. In other words, this list should be more or less the full historical set of non-duplicate gauges.</param>
        /// <param name="interpolator">An ISpatialInterpolator needs to be provided for the weighted average interpolation of gauges.</param>
        public SimpleAccumulatedResampler(IList<AccumulatedGauge> gauges, ISpatialInterpolator interpolator)
            : base(gauges, interpolator) { }

        #region GageResampler<RateTimeSeries> Members

        /// <summary>
        /// Takes the weighted sum of gauge rates at each time in Times, skipping zero weights. A
        /// -9999 rate is skipped without renormalizing the remaining weights, so missing data
        /// lowers the result, down to 0 when every gauge is missing. The output uses the Times
        /// grid.
        /// </summary>
        public override RateTimeSeries SampleRateTimeSeries(Point pt)
        {
            SpatialInterpolator.Query(pt, out int[] indexes, out double[] weights);
            if (indexes.Length == 0)
            {
                return NoDataTimeSeries();
            }

            List<double> values = new List<double>(Times.Count);

            foreach (DateTime dt in Times)
            {
                double val_t = 0;
                for (int i = 0; i < indexes.Length; i++)
                {
                    double w = weights[i];
                    if (w == 0)
                    {
                        continue;
                    }

                    int index = indexes[i];

                    double rate = Gauges[index].TimeSeries.SampleRate(dt, TimeDenominator);
                    if (rate != -9999)
                    {
                        val_t += rate * w;
                    }
                }

                values.Add(val_t);
            }

            RateTimeSeries ts = new RateTimeSeries(Times, values, TimeDenominator, InterpolationMethod.ApplyPointToPreviousSegment);
            return ts;
        }

        #endregion

    }
}
