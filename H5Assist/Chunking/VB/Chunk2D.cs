/*
 * Holds a contiguous block of lines (rows or columns of a 2D array) that starts at a given
 * absolute index, and hands out copies of single lines. ParseRows and ParseColumns split a
 * rectangular array into one array per line. The constructor records the covered index range and
 * takes the line length from the first line, which GetChunkSize then uses. The constructor and
 * GetLine both call UpdateLastAccessedDate.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Runtime.InteropServices;

namespace H5Assist.Chunking.VB;

public class Chunk2D<T> : Chunk<T> where T : struct
{
    private List<T[]> _data;
    private int _startIdx;
    private int _endIdx;

    private readonly int _sizeOfT = Marshal.SizeOf(new T());
    private int _lineLength;

    public Chunk2D(List<T[]> chunk, int startIdx) : base()
    {
        if(chunk == null) throw new ArgumentNullException("chunk");
        if(chunk.Count == 0) throw new ArgumentException("chunk");
        UpdateLastAccessedDate();
        _data = chunk;
        _startIdx = startIdx;
        // _endIdx is inclusive, so 10 lines starting at 50 cover indexes 50 through 59.
        _endIdx = startIdx + chunk.Count - 1;
        _lineLength = chunk[0].Length;
    }

    public bool ContainsLine(int idx)
    {
        if(idx >= _startIdx && idx <= _endIdx) return true;
        return false;
    }

    public T[] GetLine(int idx)
    {
        if(idx > _endIdx || idx < _startIdx) throw new IndexOutOfRangeException();

        UpdateLastAccessedDate();

        var lineValues = _data[idx - _startIdx];
        var ret = new T[lineValues.Length];
        // BlockCopy counts bytes, so the element count is scaled by the element size; it only
        // accepts arrays of primitive element types.
        Buffer.BlockCopy(lineValues, 0, ret, 0, lineValues.Length * _sizeOfT);
        return ret;
    }

    public bool TryGetLine(int idx, ref T[] values)
    {
        if (!ContainsLine(idx)) return false;

        try
        {
            values = GetLine(idx);
        }
        catch 
        {
            return false;
        }
        return true;
    }

    public override int GetChunkSize()
    {
        // Byte size, computed as if every line had the first line's length.
        return _data.Count * _lineLength * _sizeOfT;
    }

    public static Chunk2D<T> ParseColumns(T[,] values, int startIdx)
    {
        // Dimension 0 is rows, so each column becomes one line holding that many values; a 3x4
        // array gives four lines of three.
        int lineLength = values.GetLength(0);

        var valList = new List<T[]>();
        // Slots are pre-filled so the parallel workers can assign by index without resizing the
        // list.
        for (int c = 0; c < values.GetLength(1); c++) valList.Add(null);

        //Copy original array column by column, to a jagged array using multiple threads
        Parallel.For(0, values.GetLength(1),
            (col) =>
            {
                var arr = new T[lineLength];
                for (int r = 0; r < lineLength; r++) arr[r] = values[r, col];
                valList[col] = arr;
            });

        return new Chunk2D<T>(valList, startIdx);
    }

    public static Chunk2D<T> ParseRows(T[,] values, int startIdx)
    {
        int ncols = values.GetLength(1);

        var valList = new List<T[]>();
        for (int r = 0; r < values.GetLength(0); r++)
        {
            var arr = new T[ncols];
            for (int c = 0; c < ncols; c++) arr[c] = values[r, c];
            valList.Add(arr);
        }

        return new Chunk2D<T>(valList, startIdx);
    }
}
