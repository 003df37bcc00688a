using System;
using System.Collections.Generic;
using System.Linq;

namespace Geospatial.Rasterizers
{
    public static class TimeSeriesResampleMethods
    {
        /// <summary>
        /// Returns a list of dates that are separated in time by no less than the given resolution.
        /// Sample use would be to pass in a list of times to resample to; those times could be derived from
        /// multiple inputs, and we need to deduplicate them to remove resample timestamps that are too close to
        /// each other.
        /// </summary>
        /// <param name="dates"></param>
        /// <param name="minResolution"></param>
        /// <returns></returns>
        public static List<DateTime> Filter(IList<DateTime> dates, TimeSpan minResolution)
        {
            if (dates == null)
            {
                return null;
            }

            if (dates.Count == 0)
            {
                return new List<DateTime>();
            }

            List<DateTime> filtered = new List<DateTime>(dates.Count);
            DateTime prev = dates.First();
            filtered.Add(prev);
            for (int i = 1; i < dates.Count; i++)
            {
                DateTime next = dates[i];
                if (next - prev < minResolution)
                {
                    continue;
                }

                filtered.Add(next);
                prev = next;
            }

            return filtered;
        }

        /// <summary>
        /// An exact match returns the next index, otherwise the insertion index. The result can
        /// equal Count. For [1, 3, 5], searching 3 or 4 gives 2.
        /// </summary>
        public static int BinarySearchNextLargerIndex(IList<DateTime> dates, DateTime search)
        {
            int foundAt = Utility.MathHelpers.BinarySearch(dates, search);
            if (foundAt >= 0)
            {
                return foundAt + 1;
            }

            return ~foundAt;
        }

        /// <summary>
        /// An exact match returns the previous index, otherwise the index before insertion. The
        /// result can be -1. For [1, 3, 5], searching 3 gives 0 and searching 4 gives 1.
        /// </summary>
        public static int BinarySearchNextSmallerIndex(IList<DateTime> dates, DateTime search)
        {
            int foundAt = Utility.MathHelpers.BinarySearch(dates, search);
            if (foundAt >= 0)
            {
                return foundAt - 1;
            }

            return (~foundAt) - 1;
        }

        public static int BinarySearchNextLargerIndex(IReadOnlyList<DateTime> dates, DateTime search)
        {
            int foundAt = Utility.MathHelpers.BinarySearch(dates, search);
            if (foundAt >= 0)
            {
                return foundAt + 1;
            }

            return ~foundAt;
        }

        public static int BinarySearchNextSmallerIndex(IReadOnlyList<DateTime> dates, DateTime search)
        {
            int foundAt = Utility.MathHelpers.BinarySearch(dates, search);
            if (foundAt >= 0)
            {
                return foundAt - 1;
            }

            return (~foundAt) - 1;
        }

    }
}
