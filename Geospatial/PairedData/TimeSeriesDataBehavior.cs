/*
 * Sign summary of a series' values, where Initialized separates a computed copy from a default,
 * never-computed one.
 */
namespace Geospatial.PairedData
{
    public struct TimeSeriesDataBehavior
    {
        public bool AnyPositive;
        public bool AnyNegative;
        public bool AnyNoData;
        public bool AnyZero;
        public bool AllZero => AnyZero && (!AnyNegative && !AnyPositive);
        public bool Initialized;
    }
}
