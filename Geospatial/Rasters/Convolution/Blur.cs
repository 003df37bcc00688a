/*
 * Holds a square convolution kernel together with a Factor and an Offset, and builds common
 * kernels. The Gaussian and Box kernels have weights that sum to one. BoxBright is a Box kernel
 * with Factor 1.2 and Offset 20.
 */
using System;

namespace Geospatial.Rasters.Convolution
{
    public class Blur
    {
        public int Width { get { return Matrix.GetLength(1); } }
        public int Height { get { return Matrix.GetLength(0); } }
        public float[,] Matrix { get; private set; }
        public int Offset = 0;
        public float Factor = 1;

        /// <summary>
        /// The default kernel is a single cell with weight 1.
        /// </summary>
        public Blur()
        {
            Matrix = new float[1, 1];
            Matrix[0, 0] = 1;
        }

        /// <summary>
        /// Only square matrices are accepted, and the array is stored as given, so later changes to
        /// it by the caller show up in Matrix.
        /// </summary>
        public Blur(float[,] mat)
        {
            if (mat.GetLength(0) != mat.GetLength(1))
                throw new ArgumentException("mat");
            Matrix = mat;
        }

        /// <summary>
        /// Builds a kernel of side 2*reach+1 from the 2D Gaussian formula, then multiplies each
        /// weight by 1/sum so that all weights add to 1, which cancels the 1/(2*pi*sigma^2)
        /// constant. For example, reach 1 gives a 3x3 kernel whose centre weight is the largest,
        /// with the four corners the smallest.
        /// </summary>
        public static Blur Gaussian(float sigma, int reach)
        {
            var mtx = new float[(reach * 2) + 1, (reach * 2) + 1];

            float sigmaSquared = sigma * sigma;
            float sum = 0;

            for (int x = -reach; x <= reach; x++)
            {
                for (int y = -reach; y <= reach; y++)
                {
                    mtx[x + reach, y + reach] = (float)((1 / (2 * Math.PI * sigmaSquared)) *
                        Math.Exp(-((y * y) + (x * x)) / (2 * sigmaSquared)));
                    sum += mtx[x + reach, y + reach];
                }
            }

            // Normalize the Kernel
            float total = 1.0f / sum;

            for (int h = -reach; h <= reach; h++)
            {
                for (int w = -reach; w <= reach; w++)
                {
                    mtx[h + reach, w + reach] *= total;
                }
            }

            return new Blur(mtx);
        }

        /// <summary>
        /// Each of the (2*reach+1)^2 cells gets the same weight. Reach 1 gives nine cells of 1/9,
        /// and reach 0 gives a single cell of 1.
        /// </summary>
        public static Blur Box(int reach)
        {
            var mtx = new float[(reach * 2) + 1, (reach * 2) + 1];
            int size = mtx.GetLength(0) * mtx.GetLength(1);

            for (int x = -reach; x <= reach; x++)
                for (int y = -reach; y <= reach; y++)
                    mtx[x + reach, y + reach] = 1f / size;
            
            return new Blur(mtx);
        }

        /// <summary>
        /// Blurs, and slightly increases brightness.
        /// </summary>
        public static Blur BoxBright(int reach)
        {
            var b = Box(reach);
            b.Factor = 1.2f;
            b.Offset = 20;
            return b;
        }
    }
}
