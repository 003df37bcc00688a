/*
 * Holds one contiguous run of a one-dimensional series, beginning at a given global index. It maps
 * global indices to positions in that run, reports its size in bytes and returns copies of the
 * whole run. Construction and GetLine refresh the last-accessed time.
 */
using System;
using System.Runtime.InteropServices;

namespace H5Assist.Chunking.VB
{
    public class Chunk1D<T> : Chunk<T> where T : struct
    {
        T[] _data = null;
        public int StartIndex;
        public int EndIndex;

        int _sizeOfT = Marshal.SizeOf(new T());

        public Chunk1D(T[] chunk, int startIdx)
        {
            if (chunk == null) throw new ArgumentNullException("chunk");
            if (chunk.Length == 0) throw new ArgumentException("chunk");
            UpdateLastAccessedDate();

            _data = chunk;
            StartIndex = startIdx;
            // EndIndex is inclusive, so a 100-item chunk starting at 200 covers 200 through 299.
            EndIndex = startIdx + chunk.Length - 1;
        }

        #region Methods: Public: GetChunkSize, ContainsItem, GetLine, GetItem
        public override int GetChunkSize()
        {
            // Byte size is the item count times the marshalled size of T, so 100 ints give 400.
            return _data.Length * _sizeOfT;
        }

        public bool ContainsItem(int idx)
        {
            if (idx >= StartIndex && idx <= EndIndex) return true; else return false;
        }

        public T[] GetLine()
        {
            UpdateLastAccessedDate();

            T[] retVal = new T[_data.Length];
            // Callers get a fresh array, so changes to it leave the held data untouched.
            Buffer.BlockCopy(_data, 0, retVal, 0, _data.Length * _sizeOfT);

            return retVal;
        }

        public T GetItem(int idx)
        {
            if (idx > EndIndex || idx < StartIndex) throw new System.IndexOutOfRangeException();
            // Subtracting StartIndex turns the global index into an array position, so index 250
            // with start 200 reads element 50.
            return _data[idx - StartIndex];
        }
        #endregion
    }
}
