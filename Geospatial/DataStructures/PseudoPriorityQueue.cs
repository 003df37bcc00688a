/*
 * Keeps a fixed-capacity array of (index, value) pairs sorted ascending by value, so the front
 * holds the smallest value seen. Entries beyond capacity are dropped: a value not below the
 * current last is discarded when the array is full, and an insertion into a full array pushes the
 * last entry out. TakeMin pops the front and renumbers the remaining indices, and
 * NotifyValueChanged removes an entry and re-inserts it only under the conditions given there.
 */
namespace Geospatial.DataStructures
{
    using System;
    using System.Collections.Generic;

    public class PseudoPriorityQueue
    {
        /// <summary>
        /// Parallel arrays; only slots 0 through LastValidIndex are meaningful, and LastValidIndex
        /// is -1 when empty.
        /// </summary>
        public int[] Indexes;
        public double[] Values;

        public int LastValidIndex = -1;

        /// <summary>
        /// Capacity is raised to 16 when smaller; the default is 100.
        /// </summary>
        public PseudoPriorityQueue(IList<double> data = null, int sz = 100)
        {
            if (sz < 16)
            {
                sz = 16;
            }

            Indexes = new int[sz];
            Values = new double[sz];

            Regenerate(data);
        }

        /// <summary>
        /// Each element of data is offered with its list position as the index, so only the
        /// smallest values, up to capacity, survive.
        /// </summary>
        public void Regenerate(IList<double> data = null)
        {
            LastValidIndex = -1;
            for (var i = 0; i < Indexes.Length; i++)
            {
                Indexes[i] = -1;
                Values[i] = double.MaxValue;
            }

            if (data == null)
            {
                return;
            }

            for (var i = 0; i < data.Count; i++)
            {
                TryAdd(i, data[i]);
            }
        }

        public void TryAdd(int idx, double value)
        {
            if (LastValidIndex == -1)
            {
                Indexes[0] = idx;
                Values[0] = value;
                LastValidIndex = 0;
                return;
            }

            // Quick exit check
            if (value >= Values[LastValidIndex])
            {
                // There is still space
                if (LastValidIndex < Values.Length - 1)
                {
                    LastValidIndex++;
                    Indexes[LastValidIndex] = idx;
                    Values[LastValidIndex] = value;
                }

                return;
            }

            // Inserts at the first slot in [first, last] whose value is greater than value, so
            // equal values land after the existing ones.
            Action<int, int> insertLinear = delegate(int first, int last)
            {
                for (var i = first; i <= last; i++)
                {
                    var currentValue = this.Values[i];
                    if (value < currentValue)
                    {
                        this.InsertAndPushBack(i, idx, value);
                        return;
                    }
                }
            };

            // Do not use binary search if the number of elements is less than 8
            if (LastValidIndex < 8)
            {
                insertLinear(0, LastValidIndex);
                return;
            }

            // Do a binary search
            var curIdx = LastValidIndex / 2;
            // Coarse search: curIdx moves by halving steps and stops once step drops to 4 or less,
            // or on finding a slot whose predecessor is smaller or equal and whose own value is
            // larger. Example: LastValidIndex 40 starts at curIdx 20 with step 10.
            var step = curIdx / 2;
            while (curIdx > 0 && step > 4)
            {
                var currentValue = Values[curIdx];
                if (value == currentValue)
                {
                    InsertAndPushBack(curIdx, idx, value);
                    return;
                }
                else if (value < currentValue)
                {
                    var previousValue = Values[curIdx - 1];
                    if (value >= previousValue)
                    {
                        InsertAndPushBack(curIdx, idx, value);
                        return;
                    }
                    else
                    {
                        curIdx -= step;
                        step /= 2;
                    }
                }
                else
                {
                    curIdx += step;
                    step /= 2;
                }
            }

            // do a linear search (worst case scenario)
            if (curIdx < 0)
            {
                curIdx = 0;
            }

            // The final linear scan covers 2 * step + 1 slots on each side of curIdx, clamped to
            // the valid range.
            var lastLook = 2 * step + 1;
            var firstIndexToLook = curIdx - lastLook;
            if (firstIndexToLook < 0)
            {
                firstIndexToLook = 0;
            }

            var lastIndexToLook = curIdx + lastLook;
            if (lastIndexToLook > LastValidIndex)
            {
                lastIndexToLook = LastValidIndex;
            }

            insertLinear(firstIndexToLook, lastIndexToLook);
        }

        /// <summary>
        /// Returns -1 when empty. Every remaining index larger than the one taken is decreased by
        /// one, as if that element were deleted from the underlying data. Example: indexes 2, 0, 5
        /// return 2 and leave 0, 4.
        /// </summary>
        public int TakeMin()
        {
            if (LastValidIndex == -1)
            {
                return -1;
            }

            var ret = Indexes[0];

            for (var i = 1; i <= LastValidIndex; i++)
            {
                var currentIdx = Indexes[i];
                if (currentIdx > ret)
                {
                    currentIdx--;
                }

                Indexes[i - 1] = currentIdx;
                Values[i - 1] = Values[i];
            }

            LastValidIndex--;
            return ret;
        }

        /// <summary>
        /// An idx that is not present leaves the queue unchanged. After removal, the entry is
        /// re-added only when at least two entries remain and newValue is below the last stored
        /// value; otherwise it stays out.
        /// </summary>
        public void NotifyValueChanged(int idx, double newValue)
        {
            var found = false;
            for (var i = 0; i <= LastValidIndex; i++)
            {
                if (Indexes[i] == idx)
                {
                    RemoveAndPull(i);
                    found = true;
                    break;
                }
            }

            if (found)
            {
                // Re-add based on the new value in case used as a priority queue
                if (LastValidIndex > 0)
                {
                    var LastValue = Values[LastValidIndex];
                    if (newValue < LastValue)
                    {
                        TryAdd(idx, newValue);
                    }
                }
            }
        }

        private void RemoveAndPull(int localIdx)
        {
            for (var i = localIdx + 1; i <= LastValidIndex; i++)
            {
                Indexes[i - 1] = Indexes[i];
                Values[i - 1] = Values[i];
            }

            LastValidIndex--;
        }

        /// <summary>
        /// Shifts the entries from localIdx one slot back by swapping the carried pair forward.
        /// When the array is full the loop reaches the end and returns before LastValidIndex++, so
        /// the last entry falls off and the count stays the same.
        /// </summary>
        private void InsertAndPushBack(int localIdx, int pushIdx, double value)
        {
            var idx = pushIdx;
            var val = value;
            for (var i = localIdx; i <= LastValidIndex + 1; i++)
            {
                // The array is full, do not transmit this one
                if (i >= this.Indexes.Length)
                {
                    return;
                }

                // Exchange the currently stored value with the one at i (and if i is at LastValid + 1, then we will put that one too at the end)
                var newIdx = Indexes[i];
                var curIdx = Values[i];
                Indexes[i] = idx;
                Values[i] = val;
                idx = newIdx;
                val = curIdx;
            }

            LastValidIndex++;
        }
    }
}
