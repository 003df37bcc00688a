/*
 * Stores the right column, bottom row and lower-right corner values of a float raster block. NaN
 * in LowerRight and null arrays mark an unfilled perimeter, which IsValid rejects. Concatenate
 * packs the three parts into one row, and GetMaxMin scans them while skipping a no-data value.
 */
namespace Geospatial.Rasters
{
    using System;

    public class Perimeter
    {
        public Perimeter()
        {
            this.Right = null;
            this.Bottom = null;
            this.LowerRight = float.NaN;
        }

        public float[] Right;
        public float[] Bottom;
        public float LowerRight;

        public bool IsValid()
        {
            return (this.Right != null && this.Bottom != null && !float.IsNaN(this.LowerRight));
        }

        /// <summary>
        /// Needs both arrays set. The layout is Right, then Bottom, then the corner, so Right of 3
        /// and Bottom of 2 fill columns 0-2, 3-4 and 5.
        /// </summary>
        public float[,] Concatenate()
        {
            int bottomLen = this.Bottom.Length;
            int rightLen = this.Right.Length;
            float[,] concat = new float[1, bottomLen + rightLen + 1];
            // BlockCopy counts offsets and lengths in bytes, hence the sizeof(float) factors.
            Buffer.BlockCopy(this.Right, 0, concat, 0, sizeof(float) * rightLen);
            Buffer.BlockCopy(this.Bottom, 0, concat, (sizeof(float) * rightLen), sizeof(float) * bottomLen);
            concat[0, bottomLen + rightLen] = this.LowerRight;
            return concat;
        }

        public void GetMaxMin(float NoData, ref float max, ref float min)
        {
            max = Single.MinValue;
            min = Single.MaxValue;

            if (this.LowerRight != NoData)
            {
                this.MaxMinTest(this.LowerRight, ref max, ref min);
            }

            for (int i = 0; i < this.Right.Length; i++)
            {
                if (this.Right[i] != NoData)
                {
                    this.MaxMinTest(this.Right[i], ref max, ref min);
                }
            }

            for (int j = 0; j < this.Bottom.Length; j++)
            {
                if (this.Bottom[j] != NoData)
                {
                    this.MaxMinTest(this.Bottom[j], ref max, ref min);
                }
            }

            // Bounds still at their start values mean no data value was seen, so both are reported
            // as NoData.
            if (max == Single.MinValue || min == Single.MaxValue)
            {
                max = NoData;
                min = NoData;
            }

        }

        private void MaxMinTest(float value, ref float max, ref float min)
        {
            if (value > max)
            {
                max = value;
            }

            if (value < min)
            {
                min = value;
            }
        }
    }
}
