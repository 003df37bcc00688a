/*
 * Interpolates velocity vectors from point gauges onto raster cells or arbitrary points. Each
 * gauge pairs a location with a discrete velocity series, matched by index. For each target, the
 * spatial interpolator returns gauge indexes and weights, and the gauges' x and y velocities are
 * combined as a weighted sum. Raster results can be written as x, y and magnitude, or converted to
 * magnitude and direction. Gauge samples are cached for each call, so a gauge is sampled once per
 * timestep on rasters, or once over the whole timeline for point queries.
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
    public class GaugedVelocityResampler : IVelocityResampler<float>
    {
        private ISpatialInterpolator _spatialInterpolator;
        private readonly IList<Point> _gaugePoints;
        private readonly IList<IDiscreteVelocityTimeSeries> _velTimeSeries;

        public ISpatialInterpolator SpatialInterpolator
        {
            get => this._spatialInterpolator;
            protected set
            {
                // Initializes the interpolator with _gaugePoints, so the constructor assigns that
                // field before setting this property.
                if (value == null) { throw new ArgumentNullException(); }
                this._spatialInterpolator = value;
                this._spatialInterpolator.Initialize(_gaugePoints);
            }
        }

        public Extent ValidExtent { get; }
        /// <summary>
        /// May be null; the methods then use GetValueOrDefault, which gives 0, both to fill buffers
        /// and to test gauge values.
        /// </summary>
        public float? NoDataValue { get; }
        public IReadOnlyList<DateTime> Times { get; }
        public int ProfileCount => this.Times.Count;
        public int GaugeCount => _gaugePoints.Count;

        public GaugedVelocityResampler(IList<Point> gaugeLocations,
            IList<IDiscreteVelocityTimeSeries> velocityTimeSeries,
            ISpatialInterpolator spatialInterpolator,
            float? noDataValue)
        {
            if (spatialInterpolator == null) throw new ArgumentNullException(nameof(spatialInterpolator));
            if (gaugeLocations == null) throw new ArgumentNullException(nameof(gaugeLocations));
            if (velocityTimeSeries == null) throw new ArgumentNullException(nameof(velocityTimeSeries));
            // Locations and series are matched by index, so gauge i's location goes with series i.
            if (gaugeLocations.Count != velocityTimeSeries.Count)
                throw new ArgumentException("gaugeLocations must match size with velocityTimeSeries");

            _gaugePoints = gaugeLocations;
            _velTimeSeries = velocityTimeSeries;
            this.SpatialInterpolator = spatialInterpolator;
            this.NoDataValue = noDataValue;

            // The set removes duplicate times across gauges before they are sorted into the shared
            // timeline.
            var tset = new HashSet<DateTime>();
            foreach (var gv in velocityTimeSeries)
                tset.AddRange(gv.Times);
            Times = tset.OrderBy(dt => dt).ToList().AsReadOnly();
        }

        public void ResampleMagDir(ResampleArgs args, int profileIndex, ref float[] outDir, ref float[] outMag, Utility.Units.DirectionConvention desiredDirection)
        {
            var ndv = NoDataValue.GetValueOrDefault();
            args.EnsureBuffer(ref outDir, ndv);
            args.EnsureBuffer(ref outMag, ndv);
            // Copies the ref buffers to locals so the callback lambda can capture them.
            var tOutDir = outDir;
            var tOutMag = outMag;
            ResampleInternal(args.Raster, profileIndex, (px, vx, vy) =>
            {
                // Direction follows the caller's convention; the cell's combined vx and vy are
                // what get converted.
                VelocityMath.ConvertToMagDir((float)vx, (float)vy, desiredDirection, out var direction, out var magnitude);
                tOutDir[px] = (float)direction;
                tOutMag[px] = (float)magnitude;
            });
        }

        public void ResampleVxVy(ResampleArgs args, int profileIndex, ref float[] outVx, ref float[] outVy, ref float[] outVelMag)
        {
            var ndv = NoDataValue.GetValueOrDefault();
            args.EnsureBuffer(ref outVx, NoDataValue.GetValueOrDefault());
            args.EnsureBuffer(ref outVy, NoDataValue.GetValueOrDefault());
            args.EnsureBuffer(ref outVelMag, NoDataValue.GetValueOrDefault());
            var tOutVx = outVx;
            var tOutVy = outVy;
            var tOutVMag = outVelMag;
            ResampleInternal(args.Raster, profileIndex, (px, vx, vy) =>
            {
                tOutVx[px] = (float)vx;
                tOutVy[px] = (float)vy;
                // Example: vx = 3 and vy = 4 give a magnitude of 5.
                tOutVMag[px] = (float)Math.Sqrt(vx * vx + vy * vy);
            });
        }

        private void ResampleInternal(RasterDefinition rdef, int profileIndex, Action<int, double, double> pixelVxVy)
        {
            var ndv = NoDataValue.GetValueOrDefault();
            var dt = this.Times[profileIndex];
            // These per-call caches hold each gauge's sample at this timestep, shared by all
            // parallel chunks.
            var cacheX = new double[this.GaugeCount];
            var cacheY = new double[this.GaugeCount];
            var isCached = new bool[this.GaugeCount];

            Utility.Parallel.SmartFor(rdef.CellCount, (start, end) =>
            {
                for (int a = start; a <= end; a++)
                {
                    var pt = rdef.CellCenter(a);
                    // Returns indexes into the gauge list given to Initialize, each paired with
                    // its weight.
                    _spatialInterpolator.Query(pt, out var gIndexes, out var weights);
                    var iVx = 0d;
                    var iVy = 0d;
                    for (int i = 0; i < gIndexes.Length; i++)
                    {
                        var gIdx = gIndexes[i];
                        var weight = weights[i];
                        double vx, vy;

                        // The volatile read pairs with the volatile write below, which is made
                        // after the values are stored. A chunk that sees true therefore reads
                        // filled slots. Two chunks can both miss and each sample the same gauge at
                        // the same time.
                        if (System.Threading.Volatile.Read(ref isCached[gIdx]))
                        {
                            vx = cacheX[gIdx];
                            vy = cacheY[gIdx];
                        }
                        else
                        {
                            _velTimeSeries[gIdx].Sample(dt, out vx, out vy);
                            cacheX[gIdx] = vx;
                            cacheY[gIdx] = vy;
                            System.Threading.Volatile.Write(ref isCached[gIdx], true);
                        }

                        // x and y are checked separately; a component equal to the no-data value
                        // adds nothing to its sum.
                        if (vx != ndv)
                            iVx += vx * weight;

                        if (vy != ndv)
                            iVy += vy * weight;
                    }
                    // The callback turns the summed components into the output buffers for cell a.
                    pixelVxVy(a, iVx, iVy);
                }
            }, 4000);
        }

        public void SamplePointsVxVy(IList<Point> points, out float[,] outVx, out float[,] outVy)
        {
            var ndv = NoDataValue.GetValueOrDefault();
            // transpose the row/col here to get a better cache
            outVx = new float[this.ProfileCount, points.Count];
            outVy = new float[this.ProfileCount, points.Count];

            var timeList = Times.ToList();

            // this is a bit unique, as we have to sample the gauges first:
            var cacheMade = new bool[GaugeCount];
            var cacheX = new double[cacheMade.Length][];
            var cacheY = new double[cacheMade.Length][];

            for (int p = 0; p < points.Count; p++)
            {
                var pt = points[p];
                _spatialInterpolator.Query(pt, out var gIndexes, out var weights);

                // for each weighted gauge, create a new cache if there is no existing cache
                for (int j = 0; j < gIndexes.Length; j++)
                {
                    var gIdx = gIndexes[j];
                    var weight = weights[j];
                    double[] vals;
                    if (!cacheMade[gIdx])
                    {
                        // Samples the gauge's whole timeline in one call; later points reuse these
                        // arrays.
                        _velTimeSeries[gIdx].Sample(timeList, out vals, out var valsv);
                        cacheX[gIdx] = vals;
                        cacheY[gIdx] = valsv;
                        cacheMade[gIdx] = true;
                    }
                    else
                    {
                        vals = cacheX[gIdx];
                    }

                    // A timestep is added only when both components differ from the no-data value.
                    // The new arrays start at zero, so a timestep with no usable gauge stays 0.
                    for (int t = 0; t < this.ProfileCount; t++)
                    {
                        var vx = cacheX[gIdx][t];
                        var vy = cacheY[gIdx][t];

                        if (vx != ndv && vy != ndv)
                        {
                            outVx[t, p] += (float)(vx * weight);
                            outVy[t, p] += (float)(vy * weight);
                        }
                    }
                }
            }
        }
    }
}
