/*
 * Holds a set of gauges with time series, plus a spatial interpolator. From them it builds a
 * raster, a point sample or a cross-section profile at any timestep. The constructor merges all
 * gauge times into one sorted timeline, Times, and every profile index elsewhere indexes into it.
 * Subclasses define how a point's time series is built through SamplePointTimeSeries. Every
 * raster, point and line method here samples those series at a timestep. Rasters can be resampled
 * one timestep at a time or for all timesteps into a two-dimensional array.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.PairedData;
using Geospatial.Rasters;
using Geospatial.Vectors;
using Utility;
using Utility.Extensions;

namespace Geospatial.Rasterizers
{
    public abstract class GaugedTimeSeriesResampler : ITimeSeriesResampler<float>, IGauged
    {
        private ISpatialInterpolator _spatialInterpolator;
        public abstract TimeSeries SamplePointTimeSeries(Point pt);

        public List<TimeSeriesGauge> Gauges { get; protected set; }
        public int GaugeCount => this.Gauges.Count;

        public ISpatialInterpolator SpatialInterpolator
        {
            get => this._spatialInterpolator;
            protected set
            {
                // The setter initializes the interpolator with the gauge locations, so Gauges must
                // already be assigned when it runs.
                if (value == null) { throw new ArgumentNullException(); }
                this._spatialInterpolator = value;
                this._spatialInterpolator.Initialize(Gauges.Select(g => g.Location).ToList());
            }
        }
        public TimeSpan TimeSpanFilterTolerance { get; private set; } = TimeSpan.FromHours(1e-5);
        /// <summary>
        /// If Times is empty, StartTime and EndTime are default(DateTime).
        /// </summary>
        public DateTime StartTime => Times.FirstOrDefault();
        public DateTime EndTime => Times.LastOrDefault();
        public IReadOnlyList<DateTime> Times { get; protected set; } // keep the evaluation time of the rasters in a single place.
        public Extent ValidExtent { get; protected set; }
        /// <summary>
        /// Always -9999, the same value the no-data series below are filled with.
        /// </summary>
        public float? NoDataValue { get => -9999; }
        public int RoundSamplesTo { get; set; } = 3;
        public bool CanInterpolateTimesteps => true;
        public int ProfileCount => Times?.Count ?? 0;
        public bool CanResampleInParallel => true;

        public GaugedTimeSeriesResampler(IList<TimeSeriesGauge> gauges, ISpatialInterpolator interpolator)
        {
            if (gauges == null || gauges.Count == 0) throw new ArgumentException("Value cannot be null or empty.", nameof(gauges));
            if (interpolator == null) throw new ArgumentNullException(nameof(interpolator));
            this.Gauges = gauges.ToList();
            // evaluation points:
            this.Times = Gauges.SelectMany(g => g.TimeSeries.Times).OrderBy(dt => dt).Distinct().ToList();
            // Must stay after the Gauges assignment, because this setter reads Gauges.
            this.SpatialInterpolator = interpolator;
        }

        public void Resample(ResampleArgs args, DateTime time, ref float[] outData)
        {
            // EnsureBuffer sizes the buffer and prefills it with the no-data value before
            // ResampleInternal writes the cells.
            args.EnsureBuffer(ref outData, (float)this.NoDataValue);
            ResampleInternal(args.Raster, time, outData);
        }

        public void Resample(ResampleArgs args, int profileIndex, ref float[] outData)
        {
            // profileIndex must be a valid index into Times.
            this.Resample(args, Times[profileIndex], ref outData);
        }

        /// <summary>
        /// Default serial version that samples the point series at each cell center.
        /// GaugedAccumulatedResampler overrides it with a parallel per-hour rate version.
        /// </summary>
        protected virtual void ResampleInternal(RasterDefinition raster, DateTime time, float[] outData)
        {
            for (int i = 0; i < raster.CellCount; ++i)
            {
                var pt = raster.CellCenter(i);
                outData[i] = (float)SamplePointTimeSeries(pt).Sample(time);
            }
        }

        protected TimeSeries NoDataTimeSeries()
        {
            return new TimeSeries(this.Times, Enumerable.Repeat<double>(-9999, this.ProfileCount));
        }

        public float[,] SamplePoints(IList<Point> points)
        {
            // Builds each point's series once, then samples it at every timestep.
            var series = new List<TimeSeries>();
            for (int i = 0; i < points.Count; i++)
            {
                series.Add(SamplePointTimeSeries(points[i]));
            }

            // Rows are timesteps and columns are points.
            var result = new float[Times.Count, points.Count];
            for (var i = 0; i < Times.Count; i++)
            {
                var time = Times[i];
                for (var j = 0; j < points.Count; j++)
                {
                    result[i, j] = (float)series[j].Sample(time);
                }
            }

            return result;
        }

        public float[] SamplePoints(IList<Point> points, int profileIndex)
        {
            // Builds the series for each point on every call.
            var time = Times[profileIndex];
            var result = new float[points.Count];
            for (int i = 0; i < points.Count; i++)
            {
                result[i] = (float)SamplePointTimeSeries(points[i]).Sample(time);
            }
            return result;
        }

        public IProfile<float>[,] CutLines(IList<Polyline> lines)
        {
            var result = new IProfile<float>[this.ProfileCount, lines.Count];
            var discretizedLines = new List<Polyline>(lines.Count);
            var accumulatedLengths = new List<double[]>(lines.Count);

            // Discretize + Accumulate lengths once
            for (int lineIdx = 0; lineIdx < lines.Count; lineIdx++)
            {
                var line = lines[lineIdx];
                // Each line is discretized and measured only once, then reused for every timestep.
                var discretizedLine = DiscretizeForSampling(line);
                discretizedLines.Add(discretizedLine);
                accumulatedLengths.Add(discretizedLine.CumulativeSegmentLengths());
            }

            // cut each cross section
            for (int t = 0; t < this.ProfileCount; t++)
            {
                for (int lineIdx = 0; lineIdx < lines.Count; lineIdx++)
                {
                    // This still builds the point series again for every timestep.
                    var samples = SamplePoints(discretizedLines[lineIdx], t); // just get the values for this time
                    // Profile stations are the cumulative distances along the discretized line,
                    // paired with the samples at its vertices.
                    result[t, lineIdx] = new Profile<float>(accumulatedLengths[lineIdx], samples);
                }
            }
            return result;
        }

        public IProfile<float>[] CutLines(IList<Polyline> lines, int profileIndex)
        {
            var result = new IProfile<float>[lines.Count];
            for (int lineIdx = 0; lineIdx < lines.Count; lineIdx++)
            {
                var line = lines[lineIdx];
                var discretizedLine = DiscretizeForSampling(line);
                var lengths = discretizedLine.CumulativeSegmentLengths();
                var samples = SamplePoints(discretizedLine, profileIndex); // just get the values for this time
                result[lineIdx] = new Profile<float>(lengths, samples);
            }
            return result;
        }

        /// <summary>
        /// Since we sample these surfaces, we should carefully discretize the input lines to
        /// make sure we don't miss data.
        /// </summary>
        private Polyline DiscretizeForSampling(Polyline input)
        {
            var length = input.ComputeLength();

            // create a copy to discretize it:
            var discretizedLine = input.DiscretizeLine(length / 100.0);
            return discretizedLine;
        }

        public void Resample(ResampleArgs args, ref float[,] outData)
        {
            var cellCount = args.Raster.CellCount;
            // The caller's array is reused only when its shape is exactly timesteps by cells.
            if (outData == null || outData.GetLength(0) != this.ProfileCount || outData.GetLength(1) != cellCount)
                outData = new float[this.ProfileCount, cellCount];
            // Starts null, so the first Resample call allocates the band; later timesteps reuse
            // and overwrite it.
            float[] band = null;
            for (int t = 0; t < this.ProfileCount; t++)
            {
                this.Resample(args, t, ref band);
                for (int i = 0; i < cellCount; i++)
                {
                    outData[t, i] = band[i];
                }
            }
        }
    }
}
