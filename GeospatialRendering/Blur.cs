/*
 * Defines square convolution kernels, each with a Factor that scales the weighted sum and an
 * Offset added after it, in a float form (Blur) and a double form (BlurDouble) that mirror each
 * other. The static factories build Gaussian or uniform box kernels of side 2*reach+1 whose
 * weights sum to 1, and BoxBright also sets a brightening Factor and Offset. Convolution.Convolve
 * takes the kernel size from Height and its centre from Height/2. It computes sum * Factor +
 * Offset and clamps the result to 0..255. The parameterless constructors give a 1x1 identity
 * kernel.
 */
using System;
using System.Drawing.Imaging;

namespace Geospatial.Rendering
{
    public class Blur
    {
        /// <summary>
        /// Weights are stored as Matrix[row, column], so Width reads dimension 1 and Height reads
        /// dimension 0.
        /// </summary>
        public float[,] Matrix { get; private set; }
        public int Width { get { return Matrix.GetLength(1); } }
        public int Height { get { return Matrix.GetLength(0); } }
        /// <summary>
        /// Convolution.Convolve applies Offset and Factor after the weighted sum. For BoxBright, a
        /// flat area of 100 gives 100 * 1.2 + 20 = 140.
        /// </summary>
        public int Offset;
        public float Factor = 1.0f;
        // Default Identity Box
        public Blur()
        {
            Matrix = new float[1, 1];
            Matrix[0, 0] = 1;
        }
        public Blur(float[,] mat)
        {
            // Only square kernels are accepted, so convolution can take size and centre from
            // Height alone. The array itself is kept, so later changes to the caller's array alter
            // this kernel.
            if (mat.GetLength(0) != mat.GetLength(1))
                throw new ArgumentException("mat");
            Matrix = mat;
        }

        public static Blur Gaussian(float sigma, int reach)
        {
            int lgt = 2 * reach + 1; // length of return matrix

            float[,] matrix = new float[lgt, lgt];
            float sSq = sigma * sigma;

            float mSum = 0;
            // Compute matrix
            for (int y = -reach; y <= reach; y++)
            {
                for (int x = -reach; x <= reach; x++)
                {
                    // Entry is exp(-(x^2+y^2)/(2*sigma^2))/(2*pi*sigma^2). The leading constant
                    // cancels in the normalisation below, and sigma must be nonzero for finite
                    // values. With sigma 1 and reach 1, the raw centre, edge and corner are about
                    // 0.159, 0.097 and 0.059, summing to 0.779. Normalised, they become about
                    // 0.204, 0.124 and 0.075.
                    matrix[y + reach, x + reach] = (float)(1.0 / (2*Math.PI*sSq) * Math.Exp(-(x*x + y*y) / (2 * sSq)));
                    mSum += matrix[y + reach, x + reach];
                }
            }
            // loosely normalize
            float mSumInv = 1.0f / mSum;
            for (int y = -reach; y <= reach; y++)
            {
                for (int x = -reach; x <= reach; x++)
                {
                    matrix[y + reach, x + reach] *= mSumInv;
                }
            }
            return new Blur(matrix);
        }
        public static Blur Box(int reach)
        {
            int lgt = 2 * reach + 1; // length of return matrix

            float[,] matrix = new float[lgt, lgt];
            int numEl = matrix.GetLength(0) * matrix.GetLength(1);
            // Compute matrix
            for (int y = -reach; y <= reach; y++)
            {
                for (int x = -reach; x <= reach; x++)
                {
                    // Each weight is 1/(2*reach+1)^2, so the weights sum to 1. Reach 2 gives 25
                    // entries of 0.04, and reach 0 gives a 1x1 identity.
                    matrix[y + reach, x + reach] = 1.0f/numEl;
                }
            }
           
            return new Blur(matrix);
        }

        public static Blur BoxBright(int reach)
        {
            Blur b = Blur.Box(reach);
            b.Factor = 1.2f;
            b.Offset = 20;
            return b;
        }
    }
    /// <summary>
    /// Same layout and factories as Blur but with double weights. Convolution.Convolve(Bitmap,
    /// BlurDouble, int) accumulates these without truncating each product.
    /// </summary>
    public class BlurDouble
    {
        public double[,] Matrix { get; private set; }
        public int Width { get { return Matrix.GetLength(1); } }
        public int Height { get { return Matrix.GetLength(0); } }
        public int Offset;
        public double Factor = 1.0;
        // Default Identity Box
        public BlurDouble()
        {
            Matrix = new double[1, 1];
            Matrix[0, 0] = 1;
        }
        public BlurDouble(double[,] mat)
        {
            if (mat.GetLength(0) != mat.GetLength(1))
                throw new ArgumentException("mat");
            Matrix = mat;
        }

        public static BlurDouble Gaussian(double sigma, int reach)
        {
            int lgt = 2 * reach + 1; // length of return matrix

            double[,] matrix = new double[lgt, lgt];
            double sSq = sigma * sigma;

            double mSum = 0;
            // Compute matrix
            for (int y = -reach; y <= reach; y++)
            {
                for (int x = -reach; x <= reach; x++)
                {
                    matrix[y + reach, x + reach] = (double)(1.0 / (2 * Math.PI * sSq) * Math.Exp(-(x * x + y * y) / (2 * sSq)));
                    mSum += matrix[y + reach, x + reach];
                }
            }
            // loosely normalize
            double mSumInv = 1.0 / mSum;
            for (int y = -reach; y <= reach; y++)
            {
                for (int x = -reach; x <= reach; x++)
                {
                    matrix[y + reach, x + reach] *= mSumInv;
                }
            }
            return new BlurDouble(matrix);
        }
        public static BlurDouble Box(int reach)
        {
            int lgt = 2 * reach + 1; // length of return matrix

            double[,] matrix = new double[lgt, lgt];
            int numEl = matrix.GetLength(0) * matrix.GetLength(1);
            // Compute matrix
            for (int y = -reach; y <= reach; y++)
            {
                for (int x = -reach; x <= reach; x++)
                {
                    matrix[y + reach, x + reach] = 1.0 / numEl;
                }
            }

            return new BlurDouble(matrix);
        }
        /// <summary>
        /// With the defaults, the result is the 21x21 box mean scaled by 0.3 plus 160, so a flat
        /// area of 100 becomes 190.
        /// </summary>
        public static BlurDouble BoxBright(int reach = 10, double factor = 0.3, int offset = 160)
        {
            BlurDouble b = BlurDouble.Box(reach);
            b.Factor = factor;
            b.Offset = offset;
            return b;
        }
    }
}
