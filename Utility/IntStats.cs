/*
 * Counts how often each integer occurs across one or more batches, and exposes each value's share
 * of all values added so far.
 */
using System.Collections.Generic;
using System.Linq;
using Utility.DataStructures;

namespace Utility
{
    public class IntStats
    {
        public int TotalCount;
        public TranslatedList<int, float> InstanceFrequency;

        public SortedDictionary<int, int> InstanceCount;
        
        public static IntStats Compute(IList<int> data)
        {
            var stats = new IntStats();
            stats.AddData(data);

            return stats;
        }
        
        public IntStats()
        {
            InstanceCount = new SortedDictionary<int, int>();
            // The lambdas read InstanceCount and TotalCount at call time, so a key's frequency is
            // its count divided by the current total.
            InstanceFrequency = new TranslatedList<int, float>(() => InstanceCount.Keys.ToList(), k => ((float)InstanceCount[k]) / TotalCount);
        }

        public void AddData(IList<int> data)
        {
            TotalCount += data.Count;
            for (int i = 0; i < data.Count; i++)
            {
                var val = data[i];

                // For data {2, 2, 5}, InstanceCount becomes 2→2 and 5→1, with TotalCount 3.
                if (InstanceCount.TryGetValue(val, out var bucketCount))
                    InstanceCount[val] = bucketCount + 1;
                else
                    InstanceCount[val] = 1;
            }
        }
    }
}
