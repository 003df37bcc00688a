using System;

namespace Utility
{
    /// <summary>
    /// Methods to create random distributions.
    /// </summary>
    public static class RandomHelpers
    {
        /// <summary>
        /// Generate single precision [0-1) float values (note: not inclusive of 1) in a random distribution
        /// up to arraySize.
        /// </summary>
        public static float[] GenerateSingle(int arraySize)
        {
            // Seed 0 makes every call return the same sequence, so equal sizes give equal arrays.
            // A negative size throws, and zero gives an empty array.
            var rand = new Random(0);
            var buf = new float[arraySize];

            for (int i = 0; i < arraySize; i++)
                buf[i] = (float)rand.NextDouble();

            return buf;
        }

        /// <summary>
        /// Generate double precision [0-1) Double values (note: not inclusive of 1) in a random distribution
        /// up to arraySize.
        /// </summary>
        public static double[] GenerateDouble(int arraySize)
        {
            // Same seed and same draw order as GenerateSingle, so these values are the unrounded
            // form of that array.
            var rand = new Random(0);
            var buf = new double[arraySize];

            for (int i = 0; i < arraySize; i++)
                buf[i] = rand.NextDouble();

            return buf;
        }
    }
}
