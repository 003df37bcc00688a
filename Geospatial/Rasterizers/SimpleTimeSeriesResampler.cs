/*
 * Interpolates plain gauge time series at a point. It takes, at each resample time in Times, the
 * sum of every queried gauge's sampled value times its spatial weight; zero weights are skipped,
 * and a point with no neighbours returns a no-data series.
 */
using System;
using System.Collections.Generic;
using Geospatial.PairedData;
using Geospatial.Vectors;

namespace Geospatial.Rasterizers
{
    public class SimpleTimeSeriesResampler : GaugedTimeSeriesResampler
    {
        public SimpleTimeSeriesResampler(IList<TimeSeriesGauge> gauges, ISpatialInterpolator interpolator)
            : base(gauges, interpolator) { }

        public override TimeSeries SamplePointTimeSeries(Point pt)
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

                    double v = ((ITimeSeries)Gauges[index].TimeSeries).Sample(dt);
                    // Samples equal to -9999 are left out without rescaling the other weights, so
                    // that time's sum covers less than the full weight.
                    if (v != -9999)
                    {
                        val_t += v * w;
                    }
                }

                values.Add(val_t);
            }

            TimeSeries ts = new TimeSeries(Times, values);
            return ts;
        }
    }
}
