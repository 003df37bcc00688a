using System;

using NLog;

namespace GARNEMEX.Plotting.Core.Utilities.Randomization
{
    /// <summary>
    /// Static helpers that build test terrain as three square grids: row index, column index and
    /// height in [0, 1].
    /// </summary>
    public static class RandomizationAlgorithms
    {
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Generates terrain using the Midpoint Displacement algorithm with interpolation. The terrain gen
        /// has grid size 2^n + 1, being the size of our grid. Must be square in dimensions.
        /// </summary>
        /// <param name="size">The 2^n+1 value used to define the grid dimensions</param>
        /// <param name="rnd">The randomization method used</param>
        /// <param name="variance">How much randomness is applied to the terrain</param>
        /// <returns></returns>
        public static Tuple<double[][], double[][], double[][]> DiamondSquareAlgorithm(int size, Random rnd, double variance)
        {
            // All three grids are size x size. Size must be at least 1, because the corner seeding
            // indexes row 0.
            double[][] xArray = BuildEmptyGrid(size);
            double[][] yArray = BuildEmptyGrid(size);
            double[][] zArray = BuildEmptyGrid(size);

            // Initialize the Diamond Square algorithm
            InitializeGrid(xArray, true);
            InitializeGrid(yArray, false);
            InitializeZGrid(zArray, rnd);

            // The step starts at the full span and halves each pass. For example, size 5 gives
            // passes with step 4, then 2. Size - 1 should be a power of two, or the halving
            // truncates and the midpoints miss cells.
            int samples = size - 1;


            // The loop stops before step 1. At step 1 the half-step in Diamond would be 0, and its
            // column loop would never advance.
            while (samples >= 2)
            {
                // Square has to run first, because Diamond averages the centre points that Square
                // has just written.
                Square(size, samples, zArray, variance, rnd);
                Diamond(size, samples, zArray, variance, rnd);

                samples /= 2;
                // Noise halves at each finer level. With variance 1 the offsets lie in [-0.5, 0.5)
                // on the first pass and [-0.25, 0.25) on the next.
                variance /= 2;
            }

            return new Tuple<double[][], double[][], double[][]>(xArray, yArray, zArray);

        }

        /// <summary>
        /// Sample the four corners in this grid and apply their average. Implements the 'square' step of Diamond Square algorithm.
        /// </summary>
        /// <param name="size">Overall grid size</param>
        /// <param name="delta">Which sample cell index to use</param>
        /// <param name="zArray">The z-array that holds our terrain points</param>
        /// <param name="variance">The variance that is used to sample over the terrain</param>
        private static void Square(int size, int delta, double[][] zArray, double variance, Random rnd)
        {
            Logger.Trace("Square");
            // Rather than iterating over every 2 indexes here, we can just iterate over every delta in our algorithm
            for (int i = 0; i < size - 1; i += delta)
            {
                // Both bounds stop one step short of the edge, so the far corner i + delta stays
                // inside the grid.
                for (int y = 0; y < size - 1; y += delta)
                {
                    // Calculate where in our array our point will need to be
                    int x = i + delta / 2;
                    // Here z is the column index of the centre point, not a height.
                    int z = y + delta / 2;
                    Logger.Trace("X: " + x + " Y: " + z);

                    // Get the average of the corners of the square at this location
                    double avgValue = SampleSquare(i, y, delta, zArray);

                    // Apply the variance to the value we're going to use to add some randomness
                    double variedValue = SampleVariance(variance, rnd);

                    // Clamp the built value so it's within 0-1
                    zArray[x][z] = Clamp(avgValue + variedValue);

                }
            }
        }

        /// <summary>
        /// Sample adjacent points to our new point in order to average the height.
        /// </summary>
        /// <param name="size"></param>
        /// <param name="delta"></param>
        /// <param name="zArray"></param>
        /// <returns></returns>
        private static void Diamond(int size, int delta, double[][] zArray, double variance, Random rnd)
        {
            int half = delta / 2;
            // The parity of index says whether the current row sits on a corner row or halfway
            // between corner rows.
            int index = 0;

            Logger.Trace("Diamond");

            // Iterate over our grid to build the diamond
            for (int x = 0; x < size; x += half)
            {
                // Determine the starting y-offset for this pass
                int divBy2 = index % 2 == 0 ? half : 0;
                // On corner rows the start is half (edge midpoints between corners). On the rows
                // halfway between, the start is 0 (midpoints at the left edge and every delta
                // after). Either way, corners and centres are never overwritten.
                for (int y = divBy2; y < size; y += delta)
                {
                    Logger.Trace("X: " + x + " Y: " + y);

                    // Sample the diamond at this point
                    double diamondSample = SampleDiamond(x, y, delta, zArray);

                    // Apply the variance to the value
                    double variedValue = SampleVariance(variance, rnd);
                    // Points on the border have only three neighbours inside the grid. The missing
                    // one comes back as null, and Avg leaves it out.
                    zArray[x][y] = Clamp(diamondSample + variedValue);
                }

                index++;
            }
        }

        /// <summary>
        /// Clamps a value x between 0 and 1
        /// </summary>
        /// <param name="v"></param>
        /// <returns></returns>
        private static double Clamp(double v)
        {
            return Math.Min(Math.Max(v, 0), 1);
        }

        /// <summary>
        /// Get a random variance of our terrain within the confines of our variance value.
        /// </summary>
        /// <param name="variance"></param>
        /// <param name="rnd"></param>
        /// <returns></returns>
        private static double SampleVariance(double variance, Random rnd)
        {
            // The result is uniform in [-variance/2, variance/2). For example, variance 0.4 gives
            // offsets in [-0.2, 0.2).
            return (rnd.NextDouble() * variance) - (variance / 2);
        }

        /// <summary>
        /// Since every jagged array y-length must be 2^n+1, the x_size and y_size are the same.
        /// Thus we just need one of the sizes, either x_size or y_size to create our grids.
        /// </summary>
        /// <param name="size">Size of our grid</param>
        /// <returns>A double grid of size [size][size]</returns>
        private static double[][] BuildEmptyGrid(int size)
        {
            double[][] bufferArray = new double[size][];
            for (int i = 0; i < size; i++)
                bufferArray[i] = new double[size];

            return bufferArray;
        }

        /// <summary>
        /// Sample points is all a grid,
        /// For example, a grid with size 5x5 would be
        /// [0,1,2,3,4]
        /// [0,1,2,3,4]
        /// [0,1,2,3,4]
        /// [0,1,2,3,4]
        /// [0,1,2,3,4]
        /// </summary>
        /// <param name="array">The grid to build</param>
        /// <param name="useXValues">If true, will use the x-axis values for sampling</param>
        private static void InitializeGrid(double[][] array, bool useXValues)
        {
            // The first index is the row. With useXValues every cell holds its row number,
            // otherwise its column number.
            for (int i = 0; i < array.Length; i++)
            {
                double[] t = array[i];
                for (int j = 0; j < t.Length; j++)
                {
                    if (useXValues)
                        t[j] = i;
                    else
                        t[j] = j;
                }
            }
        }

        /// <summary>
        /// Initializes the corners of the z-grid
        /// </summary>
        /// <param name="zArray"></param>
        private static void InitializeZGrid(double[][] zArray, Random rnd)
        {
            // Initialize random starting point
            zArray[0][0] = rnd.NextDouble();
            // The grid is assumed square, so one length serves both indices.
            zArray[zArray.Length - 1][0] = rnd.NextDouble();
            zArray[0][zArray.Length - 1] = rnd.NextDouble();
            zArray[zArray.Length - 1][zArray.Length - 1] = rnd.NextDouble();
        }

        /// <summary>
        /// Sampling a square is averaging all in-between values.
        /// </summary>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <param name="delta"></param>
        /// <param name="zArray"></param>
        /// <returns></returns>
        private static double SampleSquare(int x, int y, int delta, double[][] zArray)
        {
            // Get the four corners of this grid section
            double? topLeft = GetValue(x, y, zArray);
            // The names follow the first index as the horizontal one. The average does not depend
            // on which name is which.
            double? bottomLeft = GetValue(x + delta, y, zArray);
            double? topRight = GetValue(x, y + delta, zArray);
            double? bottomRight = GetValue(x + delta, y + delta, zArray);

            // Compute the average of the corners
            Logger.Trace("Sampling for [" + x + "," + y +"] is " + Avg(topLeft, bottomLeft, topRight, bottomRight));
            Logger.Trace("Values: [" + topLeft + "," + bottomLeft + "," + topRight + "," + bottomRight + "]");

            return Avg(topLeft, bottomLeft, topRight, bottomRight);
        }

        /// <summary>
        /// Diamond is sampled by testing the adjacent sides and averaging them
        /// </summary>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <param name="delta"></param>
        /// <param name="zArray"></param>
        /// <returns></returns>
        private static double SampleDiamond(int x, int y, int delta, double[][] zArray)
        {
            int half = delta / 2;

            double? left = GetValue(x - half, y, zArray);
            double? right = GetValue(x + half, y, zArray);
            double? top = GetValue(x, y - half, zArray);
            double? bottom = GetValue(x, y + half, zArray);

            Logger.Trace("Sampling for [" + x + "," + y + "] is " + Avg(left, right, top, bottom));
            Logger.Trace("Values: [" + left + "," + right + "," + top + "," + bottom + "]");

            return Avg(left, right, top, bottom);
        }

        /// <summary>
        /// Average a set of values.
        /// </summary>
        /// <param name="values"></param>
        /// <returns></returns>
        private static double Avg(params double?[] values)
        {
            // Count is a double, so when every value is null the result is NaN rather than an
            // exception.
            double sum = 0;
            double count = 0;

            foreach (double? d in values)
            {
                if (d != null)
                {
                    count += 1;
                    sum += (double)d;
                }
            }

            return sum / count;
        }

        /// <summary>
        /// Gets the z-value at a location in a given grid.
        /// </summary>
        /// <param name="x">X Value</param>
        /// <param name="y">Y Value</param>
        /// <param name="array">Grid to get point from</param>
        /// <returns>The double value found at the [X][Y] value</returns>
        private static double? GetValue(int x, int y, double[][] array)
        {
            // Return null if the point lays outside the array bounds
            if (x < 0 || y < 0 || x >= array.Length)
                return null;

            // Out-of-range indices give null rather than throwing. This lets border samples
            // average only the neighbours that exist.
            double? ret = null;
            var t = array[x];

            if (y < t.Length)
                ret = t[y];

            return ret;

        }
    }
}
