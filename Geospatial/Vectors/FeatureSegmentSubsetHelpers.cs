/*
 * Extension methods over lists of FeatureSegmentSubset: Dedupe merges, in place, neighbouring
 * subsets that share a Fid and whose spans are consecutive or overlapping, and the two
 * IterateAllCandidates overloads walk every candidate index. Dedupe compares only list neighbours,
 * so same-Fid subsets are merged only where the list already places them next to each other.
 */
using System.Numerics;
using System.Runtime.CompilerServices;
using Geospatial.Rasters;



namespace Geospatial.Vectors;

public static class FeatureSegmentSubsetHelpers
{
    public static void Dedupe(this List<FeatureSegmentSubset> subsets)
    {
        if (subsets.Count == 0) return;
        
        var current = subsets[0];
        // Each subset is reduced to one span, from its first range's Start to its last range's
        // End.
        Range1D currentRange = new Range1D(current.Ranges[0].Start, current.Ranges[^1].End);
        int index = 0;

        for (int i = 1; i < subsets.Count; i++)
        {
            var next = subsets[i];
            var nextRange = new Range1D(next.Ranges[0].Start, next.Ranges[^1].End);
            if (current.Fid == next.Fid && currentRange.IsConesecutiveOrOverlappingWith(nextRange))
            {
                current = current.Merge(next);
                // Widens the running span to cover both, e.g. [0,5] and [3,9] give [0,9].
                currentRange = new Range1D(Math.Min(currentRange.Start, nextRange.Start), Math.Max(currentRange.End, nextRange.End));
            }
            else
            {
                // The finished subset is written back to slot index, which never passes i, so
                // entries not yet read are never overwritten.
                subsets[index] = current;
                index++;
                current = next;
                currentRange = nextRange;
            }
        }

        subsets[index] = current;

        // Trims the leftover tail, e.g. five subsets merged into two leave index 1, so three
        // entries from position 2 are removed.
        if (index != subsets.Count - 1) subsets.RemoveRange(index + 1, subsets.Count - 1 - index);
    }

    public static IEnumerable<int> IterateAllCandidates(this List<FeatureSegmentSubset> subsets)
    {
        // Relies on FeatureSegmentSubset's own enumerator for the candidates of each item.
        foreach (var item in subsets)
                foreach (var candidate in item)
                    yield return candidate;
    }
    

    

    [MethodImpl(MethodImplOptions.AggressiveInlining)]
    public static void IterateAllCandidates<T>(this IList<FeatureSegmentSubset> subsets, T model, Action<T, int, int> executeCandidate)
    {
        for (var i = 0; i < subsets.Count; i++)
        {
            var item = subsets[i];
            for (var j = 0; j < item.Ranges.Count; j++)
            {
                var range = item.Ranges[j];
                // End is inclusive, so a range [2,4] calls executeCandidate with 2, 3 and 4.
                for (var k = range.Start; k <= range.End; k++) executeCandidate(model, item.Fid, k);
            }
        }
    }
    
    
}
