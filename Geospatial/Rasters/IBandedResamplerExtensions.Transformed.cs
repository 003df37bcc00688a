using System.Collections.Generic;
using System.Linq;
using Geospatial.Transformers;
using Geospatial.Vectors;

namespace Geospatial.Rasters
{
    public static partial class IBandedResamplerExtensions
    {
        internal partial class TransformedBandedResampler<T>
        {
            /// <summary>
            /// Points given in target space are mapped back into the base resampler's space;
            /// the result is [profile, point] in the order of the points.
            /// </summary>
            public T[,] SamplePoints(IList<Point> points)
            {
                return _baseRes.SamplePoints(ToSource(points));
            }

            public T[] SamplePoints(IList<Point> points, int profileIndex)
            {
                return _baseRes.SamplePoints(ToSource(points), profileIndex);
            }

            private List<Point> ToSource(IList<Point> points)
            {
                var pts = points as Point[] ?? points.ToArray();
                var outPts = new Point[pts.Length];
                _reversed.Transform(pts, outPts);
                return outPts.ToList();
            }
        }

        internal partial class TransformedBandedRasterizer<T>
        {
            /// <summary>
            /// The whole transformed grid of one profile, read with nearest sampling.
            /// </summary>
            public void GetProfile(int profileIndex, ref T[] outData)
            {
                Resample(new ResampleArgs(RasterDefinition, InterpolationMode.Nearest), profileIndex, ref outData);
            }
        }
    }
}
