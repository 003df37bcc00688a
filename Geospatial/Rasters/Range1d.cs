/*
 * An inclusive integer interval with comparisons, and with list operations that keep a list of
 * intervals sorted, merging any intervals that overlap or touch. The "WithGap" tests count ranges
 * ending at n and starting at n+1 as touching. InsertInto depends on them to keep the list sorted
 * with at least one missing integer between neighbours, and the list Merge builds on InsertInto.
 */
using System;
using System.Collections.Generic;
using Utility;


namespace Geospatial.Rasters
{
    public struct Range1D
    {
        private const int NullValue = int.MinValue;
        /// <summary>
        /// The null range has both ends at int.MinValue, the one value IsNull accepts.
        /// </summary>
        public static readonly Range1D NullRange = new Range1D(int.MinValue, int.MinValue);
        public readonly int Start;
        public readonly int End;

        public bool IsNull()
        {
            return Start == NullValue && End == NullValue;
        }

        /// <summary>The number of integers in the range, both ends counted.</summary>
        public int Count => End - Start + 1;

        public Range1D(int start, int end)
        {
            Start = start;
            End = end;
        }

        public bool Contains(Range1D other)
        {
            return Start <= other.Start && End >= other.End;
        }

        public bool Contains(int idx)
        {
            return idx >= Start && idx <= End;
        }

        public bool IsStrictlyBefore(Range1D other)
        {
            return End < other.Start;
        }

        /// <summary>
        /// True only if at least one integer lies between the ranges: [1,3] before [5,6] is true,
        /// but [1,3] before [4,6] is false.
        /// </summary>
        public bool IsStrictlyBeforeWithGap(Range1D other)
        {
            return End < other.Start - 1;
        }

        public bool StartsBefore(Range1D other)
        {
            return Start < other.Start;
        }

        public bool IsStrictlyAfter(Range1D other)
        {
            return other.End < Start;
        }

        /// <summary>
        /// Mirror of IsStrictlyBeforeWithGap: true only if at least one integer separates other's
        /// end from this range's start.
        /// </summary>
        public bool IsStrictlyAfterWithGap(Range1D other)
        {
            return other.End < Start - 1;
        }

        public bool EndsAfter(Range1D other)
        {
            return End > other.End;
        }

        public bool IsNotAfter(Range1D other)
        {
            return !EndsAfter(other);
        }

        public bool IsNotBefore(Range1D other)
        {
            return !StartsBefore(other);
        }

        /// <summary>
        /// Smallest range covering both, which fills any gap between them: [1,2] with [5,6] gives
        /// [1,6].
        /// </summary>
        public Range1D Merge(Range1D other)
        {
            return new Range1D(Math.Min(Start, other.Start), Math.Max(End, other.End));
        }

        /// <summary>
        /// True when the two ranges overlap or touch with no integer between them, so that they
        /// make one range together: [1,3] with [4,6] or [2,5], but not [5,6].
        /// </summary>
        public bool IsConesecutiveOrOverlappingWith(Range1D other)
        {
            return !IsStrictlyBeforeWithGap(other) && !IsStrictlyAfterWithGap(other);
        }

        /// <summary>
        /// The union of two sorted lists of separate ranges, again sorted with touching and
        /// overlapping ranges joined (each of b is added through InsertInto). Neither input changes.
        /// </summary>
        public static Utility.DataStructures.CompactList<Range1D> Merge(IList<Range1D> a, IList<Range1D> b)
        {
            var merged = new List<Range1D>(a);
            foreach (var r in b) InsertInto(merged, r);
            var retn = new Utility.DataStructures.CompactList<Range1D>();
            foreach (var r in merged) retn.Add(r);
            return retn;
        }

        /// <summary>
        /// Expects existingRanges sorted and gap-separated, and keeps it so. Ranges the new one
        /// overlaps or touches are collapsed into one entry; otherwise the new range is inserted at
        /// its sorted position. A null list throws.
        /// </summary>
        public static void InsertInto(List<Range1D> existingRanges, Range1D newRange)
        {
            if (existingRanges == null)
                throw new ArgumentNullException("existingRanges");
            if (existingRanges.Count == 0)
            {
                existingRanges.Add(newRange);
                return;
            }

            // The indexes of the first and last existing entries that the new range touches;
            // NullValue means no entry has been found yet.
            int touchingRangeStartIdx = NullValue;
            int touchingRangeEndIdx = NullValue;
            for (int i = 0; i < existingRanges.Count; i++)
            {
                Range1D curRange = existingRanges[i];
                // Skips entries that end at least one integer before the new range starts.
                if (newRange.IsStrictlyAfterWithGap(curRange))
                    continue;

                if (touchingRangeStartIdx == NullValue)
                {
                    // The first entry not skipped lies after the new range with a gap, so the new
                    // range goes in just before it.
                    if (newRange.IsStrictlyBeforeWithGap(curRange))
                    {
                        existingRanges.Insert(i, newRange);
                        return;
                    }
                    // The new range ends within this entry, so this entry alone absorbs it.
                    if (newRange.IsNotAfter(curRange))
                    {
                        existingRanges[i] = newRange.Merge(curRange);
                        return;
                    }
                    // The new range reaches past this entry, so later entries may also have to
                    // join the merge.
                    touchingRangeStartIdx = i;
                    continue;
                }
                else
                {
                    // This entry starts after a gap, so the last touched entry is the previous
                    // one.
                    if (newRange.IsStrictlyBeforeWithGap(curRange))
                    {
                        touchingRangeEndIdx = i - 1;
                        break;
                    }
                    // The new range ends within this entry, so this entry is the last one touched.
                    if (newRange.IsNotAfter(curRange))
                    {
                        touchingRangeEndIdx = i;
                        break;
                    }
                    continue;
                }
            }

            // Every entry lies before the new range with a gap, so the new range is appended.
            if (touchingRangeStartIdx == NullValue) // No touching ranges were found
            {
                existingRanges.Add(newRange);
                return;
            }

            Range1D startingRange = existingRanges[touchingRangeStartIdx];
            // The new range runs past every later entry: with [1,2],[5,6], inserting [4,9] drops
            // [5,6] and appends [4,9], giving [1,2],[4,9].
            if (touchingRangeEndIdx == NullValue)
            {
                existingRanges.RemoveRange(touchingRangeStartIdx, existingRanges.Count - touchingRangeStartIdx);
                existingRanges.Add(newRange.Merge(startingRange));
                return;
            }
            // Only one entry is touched: with [1,2],[5,6],[10,12], inserting [4,7] replaces [5,6]
            // with [4,7].
            if (touchingRangeStartIdx == touchingRangeEndIdx)
            {
                existingRanges[touchingRangeStartIdx] = newRange.Merge(startingRange);
                return;
            }

            // Several entries are touched: with [1,2],[4,5],[7,9], inserting [3,8] merges all
            // three into [1,9], removes entries 1 and 2, and stores [1,9] at index 0.
            var endingRange = existingRanges[touchingRangeEndIdx];
            var mergedRange = newRange.Merge(startingRange).Merge(endingRange);
            existingRanges.RemoveRange(touchingRangeStartIdx + 1, touchingRangeEndIdx - touchingRangeStartIdx);
            existingRanges[touchingRangeStartIdx] = mergedRange;
        }

        /// <summary>
        /// Compares both ends, so two null ranges compare equal.
        /// </summary>
        public static bool operator ==(Range1D A, Range1D B)
        {
            return (A.Start == B.Start) && (A.End == B.End);
        }

        public static bool operator !=(Range1D A, Range1D B)
        {
            return !(A == B);
        }

        /// <summary>
        /// Only a boxed Range1D can be equal, and the comparison goes through ==.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj == null) return false;
            if (obj is Range1D)
            {
                Range1D other = (Range1D)obj;
                return other == this;
            }

            return false;
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }
    }
}
