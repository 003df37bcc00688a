/*
 * Holds parallel arrays of source indices and weights for a weighted interpolation; entries can be
 * added one at a time and the weights scaled so they sum to one.
 */
namespace Geospatial.Rasters
{
    using System;
    using System.Linq;

    public struct InterpolationData
    {
        public int[] Index;
        public double[] Weights;
        public int Count => Index == null ? 0 : Index.Length;

        public InterpolationData(int[] idx, double[] wts)
        {
            this.Index = idx;
            this.Weights = wts;
        }
        public InterpolationData(int idx, double wt)
        {
            this.Index = new int[1];
            this.Weights = new double[1];
            this.Index[0] = idx;
            this.Weights[0] = wt;
        }
        /// <summary>
        /// Grows both arrays by one per call, copying the old entries, then writes the new pair at
        /// the last slot; for example, Index [4, 7] becomes length 3 with idx at position 2.
        /// Because the fields are replaced, call it on the stored variable, not on a copy of this
        /// struct.
        /// </summary>
        public void AddPoint(int idx, double wt)
        {
            if (this.Index == null)
            {
                this.Index = new int[1];
                this.Weights = new double[1];
            }
            else
            {
                int[] newIndex = new int[this.Index.Count() + 1];
                var oldIndex = this.Index;
                this.Index = newIndex;
                if (oldIndex != null)
                {
                    Array.Copy(oldIndex, this.Index, Math.Min(this.Index.Count() + 1, oldIndex.Length));
                }

                var newWeights = new double[this.Weights.Count() + 1];
                var oldWeights = this.Weights;
                this.Weights = newWeights;
                if (oldWeights != null)
                {
                    Array.Copy(oldWeights, this.Weights, Math.Min(this.Weights.Count() + 1, oldWeights.Length));
                }
            }

            this.Index[this.Index.Count() - 1] = idx;
            this.Weights[this.Weights.Count() - 1] = wt;
        }
        /// <summary>
        /// Divides each weight by their total, so [1, 3] becomes [0.25, 0.75]; a zero total yields
        /// NaN or infinite weights.
        /// </summary>
        public void Normalize()
        {
            double sum = 0;
            for (int i = 0; i < this.Weights.Length; ++i)
            {
                sum += this.Weights[i];
            }
            for (int i = 0; i < this.Weights.Length; ++i)
            {
                this.Weights[i] /= sum;
            }
        }
    }
}
