/*
 * Translates between the LineStyle enum and WPF-style stroke dash arrays of dash and gap lengths,
 * in both directions. The forward mapping is the only source of truth: the reverse lookup calls it
 * for each enum value.
 */
using System.Linq;

namespace GARNEMEX.Plotting.SciChart2D.DataModel
{
    public static class LineStyleDashArrays
    {
        public static readonly double[] LARGE_DASH = { 20, 10 };
        public static readonly double[] SMALL_DASH = { 2, 2 };
        public static readonly double[] NO_DASHES = { };

        public static double[] ConvertLineStyleToDashArrays(LineStyle style)
        {
            // Every style other than LargeDashes and SmallDashes, Normal among them, maps to the
            // empty array, which draws a solid line. The returned arrays are the shared static
            // instances, not copies.
            double[] dashes = NO_DASHES;
            switch (style)
            {
                case LineStyle.LargeDashes:
                    dashes = LARGE_DASH;
                    break;
                case LineStyle.SmallDashes:
                    dashes = SMALL_DASH;
                    break;
            }
            return dashes;
        }

        public static LineStyle ConvertDashArraysToLineStyle(double[] strokeDashArray)
        {
            LineStyle output = LineStyle.Normal;
            if (strokeDashArray != null)
            {
                // Takes the first enum value, in declaration order, whose dash array matches
                // element by element. A null input, or an array that matches no style, stays
                // Normal.
                foreach (LineStyle style in System.Enum.GetValues(typeof(LineStyle)))
                {
                    double[] dashes = ConvertLineStyleToDashArrays(style);
                    if (dashes != null && dashes.SequenceEqual(strokeDashArray))
                    {
                        output = style;
                        break;
                    }
                }
            }

            return output;
        }
    }
}
