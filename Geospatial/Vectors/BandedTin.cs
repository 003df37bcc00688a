/*
 * Presents a triangulated surface that carries per-vertex value arrays (bands) as a float raster
 * source. Resample rasterizes the triangulation onto the requested grid and gives each covered
 * pixel the barycentric blend of the band values at the three vertices of the triangle covering
 * it. Bands are indexed by the triangulation's point indices. The double-valued constructor
 * converts each band to float inside a delegate handed to Any.
 */
using Geospatial.Rasters;
using System;
using System.Collections.Generic;
using Utility;
using Utility.DataStructures;

namespace Geospatial.Vectors
{
    public class BandedTin : Rasters.IBandedResampler<float>, Geospatial.Rasters.ISurface<float>
    {
        readonly Tin _tin;
        readonly IList<Any<float[]>> _bands;

        public int ProfileCount => _bands.Count;
        public Extent ValidExtent => _tin.Extent;
        /// <summary>
        /// Passed to EnsureBuffer at the start of Resample. Rasterize writes only the pixels its
        /// callback is called for.
        /// </summary>
        public float? NoDataValue => -9999.0f;
        public bool CanResampleInParallel => true;

        public BandedTin(Tin tin, IList<Any<float[]>> bands)
        {
            _tin = tin ?? throw new ArgumentNullException(nameof(tin));
            _bands = bands ?? throw new ArgumentNullException(nameof(bands));
        }

        public BandedTin(Tin tin, IList<Any<double[]>> bands)
        {
            _tin = tin ?? throw new ArgumentNullException(nameof(tin));
            if (bands == null) throw new ArgumentNullException(nameof(bands));

            _bands = new Any<float[]>[bands.Count];

            for (int i = 0; i < bands.Count; i++)
            {
                // Copies the loop counter so each delegate captures its own index. Capturing i
                // directly would make every delegate read bands[bands.Count].
                var bandIndex = i;
                _bands[i] = new Any<float[]>(()=> 
                {
                    var bnd = bands[bandIndex].Value;
                    var bndF = new float[bnd.Length];
                    for (int j = 0; j < bnd.Length; j++)
                    {
                        bndF[j] = (float)bnd[j];
                    }
                    return bndF;
                });
            }
        }

        public void Resample(ResampleArgs args, int profileIndex, ref float[] outData)
        {
            args.EnsureBuffer<float>(ref outData, NoDataValue.GetValueOrDefault());
            var zValues = _bands[profileIndex].Value;
            // A ref parameter cannot be used inside a lambda, so the callback writes through this
            // local, which refers to the same array as outData.
            var tmp = outData;

            _tin.Rasterize(args.Raster, (px, triIdx, bary) =>
            {
                var tri = _tin.TriangleDefinition[triIdx];
                
                // zValues is indexed by the global vertex indices p0, p1 and p2, so each band
                // needs one value per triangulation point.
                tmp[px] = bary.Interpolate(zValues[tri.p0], zValues[tri.p1], zValues[tri.p2]);

            });

        }

        public float[,] SamplePoints(IList<Point> points)
        {
            throw new NotImplementedException();
        }

        public float[] SamplePoints(IList<Point> points, int profileIndex)
        {
            throw new NotImplementedException();
        }

        public void Resample(ResampleArgs args, ref float[,] outData)
        {
            throw new NotImplementedException();
        }
    }
}
