/*
 * Interpolates values known at a fixed set of points onto every raster cell by inverse distance
 * weighting. The constructor computes one weight per point for each cell centre, caps it at
 * MaxWeight and normalizes each cell's weights so they sum to one. Rasterize then only forms
 * weighted sums of the supplied z values, which are matched to points by index.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.Vectors;
using Geospatial.Rasters;

namespace Geospatial.Vectors.Rasterizers
{
    public class SurfaceRasterizer
    {
        public Geospatial.Rasters.RasterDefinition Raster { get { return _raster; } }
        readonly RasterDefinition _raster;
        readonly IList<Point> _points;
        /// <summary>
        /// Indexed [cell, point]; the points list is later used only for its count.
        /// </summary>
        readonly double[,] _normalizedInvDistanceWeights;

        const double MaxWeight = 100000.0;

        public SurfaceRasterizer(RasterDefinition raster, IList<Point> points)
        {
            if (raster.IsNull()) throw new ArgumentNullException(nameof(raster));
            if (points == null || points.Count == 0) throw new ArgumentNullException(nameof(points));

            _raster = raster;
            _points = points;
            _normalizedInvDistanceWeights = new double[_raster.CellCount, points.Count];

            for (var c = 0; c < _raster.CellCount; c++)
            {
                var pt = _raster.CellCenter(c);

                var sum = 0.0;

                for (var p = 0; p < points.Count; p++)
                {
                    var r = 1.0 / pt.DistanceTo(points[p]);

                    // A distance below 1e-5 is capped here, including zero, where 1/0 is infinity.
                    // This keeps the sum finite while that point still dominates.
                    if (r > MaxWeight || double.IsNaN(r)) r = MaxWeight;

                    sum += r;

                    _normalizedInvDistanceWeights[c, p] = r;
                }

                // For example, distances 1 and 4 give raw weights 1 and 0.25, with a sum of 1.25,
                // so the weights become 0.8 and 0.2.
                for (var p = 0; p < points.Count; p++)
                    _normalizedInvDistanceWeights[c, p] = _normalizedInvDistanceWeights[c, p] / sum;
            }
        }


        public void Rasterize(double[] zValues, ref double[] buffer)
        {
            if (zValues == null || zValues.Length != _points.Count)
                throw new ArgumentException("Z Value buffer doesn't match input point length.");

            // The buffer is replaced only when it is null or its length differs. If any z value equals -9999,
            // every cell is set to -9999.
            if (buffer == null || _raster.CellCount != buffer.Length) buffer = new double[_raster.CellCount];

            // Only rasterize when none of the zValues are no-data
            if (zValues.All(a => a != -9999))
                RasterizeInternal(zValues, buffer);
            else
                Array.Fill(buffer, -9999d);

        }

        private void RasterizeInternal(double[] zValues, double[] buffer)
        {
            for (var c = 0; c < _raster.CellCount; c++)
            {
                // Cleared first, since a reused buffer may hold an earlier result.
                buffer[c] = 0.0;
                for (var p = 0; p < zValues.Length; p++)
                {
                    var zValue = zValues[p];
                    // With weights 0.8 and 0.2, z values 10 and 20 give 12.
                    buffer[c] += zValue * _normalizedInvDistanceWeights[c, p];
                }
            }
        }
    }
}
