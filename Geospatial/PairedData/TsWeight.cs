/*
 * Pairs an index into a value list with a multiplier, and a query's result is the sum of Evaluate
 * over its weights. NullWeight, with index −1 and weight 0, marks an absent weight. Equality
 * compares index and weight exactly, which IsNull and the operators rely on.
 */
using System;
using System.Collections.Generic;

namespace Geospatial.PairedData
{
    public struct TsWeight
    {
        public readonly int Index;
        public readonly double Weight;

        /// <summary>
        /// Index −1 is out of range for any list, so check IsNull before calling Evaluate.
        /// </summary>
        public static readonly TsWeight NullWeight = new TsWeight(-1, 0.0);
        public static bool IsNull(TsWeight tsw)
        {
            return tsw == NullWeight;
        }

        public bool IsNull() => IsNull(this);

        public TsWeight(int idx, double w)
        {
            Index = idx;
            Weight = w;
        }

        public double Evaluate(IList<double> values)
        {
            return (values[Index] * Weight);
        }

        public float Evaluate(IList<float> values)
        {
            // Multiplies in double, then narrows the product to float.
            return (float)(values[Index] * Weight);
        }

        public override bool Equals(Object obj)
        {
            //Check for null and compare run-time types.
            if (obj == null)
            {
                return false;
            }

            if (obj is TsWeight)
            {
                TsWeight tsw = (TsWeight)obj;
                return (this.Equals(tsw));
            }

            return false;
        }

        public bool Equals(TsWeight tsw)
        {
            // Exact floating-point comparison, so weights that differ only by rounding are not
            // equal.
            if (tsw.Index == this.Index && tsw.Weight == this.Weight)
                return true;
            else
                return false;
        }

        public override int GetHashCode()
        {
            // Combines both fields with the 17/23 multiply-add, and unchecked lets overflow wrap
            // instead of throwing.
            unchecked
            {
                int hash = 17;
                hash = hash * 23 + Index.GetHashCode();
                hash = hash * 23 + Weight.GetHashCode();
                return hash;
            }
        }

        public static bool operator ==(TsWeight left, TsWeight right)
        {
            return (left.Equals(right));
        }

        public static bool operator !=(TsWeight left, TsWeight right)
        {
            return !(left == right);
        }
    }
}
