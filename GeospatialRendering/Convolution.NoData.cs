using Geospatial.Rasters;

namespace Geospatial.Rendering
{
    public static partial class Convolution
    {
        /// <summary>
        /// Box blur of a float raster through summed-area tables: each valid cell becomes the mean
        /// of the valid cells in its (2*radius+1)^2 window (cut at the raster edges) times scale
        /// plus offset. Cells holding noData stay noData and take no part in any mean.
        /// </summary>
        public static float[] ConvolveBoxSAT_NoDataAware(float[] data, RasterDefinition raster, int radius,
            float scale = 1f, float offset = 0f, float noData = -9999f)
        {
            int rows = raster.Rows, cols = raster.Cols;
            radius = Math.Abs(radius);
            var result = new float[data.Length];
            if (radius == 0)
            {
                Array.Copy(data, result, data.Length);
                return result;
            }

            // Tables have one leading row and column of zeros, so the sum of cells [r0, r1) x
            // [c0, c1) is S[r1, c1] - S[r0, c1] - S[r1, c0] + S[r0, c0].
            var sums = new double[rows + 1, cols + 1];
            var counts = new int[rows + 1, cols + 1];
            for (int r = 0; r < rows; r++)
            {
                double rowSum = 0;
                int rowCount = 0;
                for (int c = 0; c < cols; c++)
                {
                    float v = data[r * cols + c];
                    if (v != noData && !float.IsNaN(v))
                    {
                        rowSum += v;
                        rowCount++;
                    }
                    sums[r + 1, c + 1] = sums[r, c + 1] + rowSum;
                    counts[r + 1, c + 1] = counts[r, c + 1] + rowCount;
                }
            }

            Parallel.For(0, rows, r =>
            {
                int r0 = Math.Max(0, r - radius), r1 = Math.Min(rows, r + radius + 1);
                for (int c = 0; c < cols; c++)
                {
                    int idx = r * cols + c;
                    float v = data[idx];
                    if (v == noData || float.IsNaN(v))
                    {
                        result[idx] = noData;
                        continue;
                    }
                    int c0 = Math.Max(0, c - radius), c1 = Math.Min(cols, c + radius + 1);
                    double sum = sums[r1, c1] - sums[r0, c1] - sums[r1, c0] + sums[r0, c0];
                    int count = counts[r1, c1] - counts[r0, c1] - counts[r1, c0] + counts[r0, c0];
                    result[idx] = (float)(sum / count) * scale + offset;
                }
            });
            return result;
        }
    }
}
