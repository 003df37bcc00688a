using System.Runtime.InteropServices;
using H5Assist.Identifiers;
using H5Assist.Native;

namespace H5Assist;

public partial class H5Reader
{
    #region Whole datasets

    /// <summary>
    /// Reads a whole dataset into a new array (a 2-D or higher dataset is flattened in row-major order).
    /// Numbers are converted by HDF5 to the element type asked for.
    /// </summary>
    public void ReadDataset<T>(string name, ref T[] data)
    {
        long d = OpenDatasetId(name);
        try
        {
            long n = DatasetDims(d).Aggregate(1L, (a, b) => a * (long)b);
            if (data == null || data.Length != n) data = new T[n];
            H5Types.Read(d, false, H5.S_ALL, H5.S_ALL, data, n);
        }
        finally { H5.H5Dclose(d); }
    }

    /// <summary>Reads a whole 2-D dataset (a 1-D dataset becomes one column).</summary>
    public void ReadDataset<T>(string name, ref T[,] data)
    {
        long d = OpenDatasetId(name);
        try
        {
            var dims = DatasetDims(d);
            int rows = dims.Length > 0 ? (int)dims[0] : 1;
            int cols = (int)(dims.Length > 1 ? dims.Skip(1).Aggregate(1UL, (a, b) => a * b) : 1UL);
            if (data == null || data.GetLength(0) != rows || data.GetLength(1) != cols) data = new T[rows, cols];
            H5Types.Read(d, false, H5.S_ALL, H5.S_ALL, data, (long)rows * cols);
        }
        finally { H5.H5Dclose(d); }
    }

    /// <summary>Reads a whole 3-D dataset.</summary>
    public void ReadDataset<T>(string name, ref T[,,] data)
    {
        long d = OpenDatasetId(name);
        try
        {
            var dims = DatasetDims(d);
            if (dims.Length != 3) throw new IncorrectDimensionException(name, 3);
            if (data == null || data.GetLength(0) != (int)dims[0] || data.GetLength(1) != (int)dims[1] || data.GetLength(2) != (int)dims[2])
                data = new T[dims[0], dims[1], dims[2]];
            H5Types.Read(d, false, H5.S_ALL, H5.S_ALL, data, data.LongLength);
        }
        finally { H5.H5Dclose(d); }
    }

    /// <summary>Reads a whole dataset converting its values to T.</summary>
    public void ReadDatasetAs<T>(string name, ref T[] data) => ReadDataset(name, ref data);

    /// <summary>Reads a whole dataset into an array of its own element type and shape.</summary>
    public object GetDataset(string name)
    {
        long d = OpenDatasetId(name);
        long t = H5.H5Dget_type(d);
        try
        {
            Type et = H5Types.ToClr(t);
            if (et == typeof(CompoundFieldDefinition)) return ReadCompoundElements(name);
            var dims = DatasetDims(d).Select(v => (int)v).ToArray();
            if (dims.Length == 0) dims = new[] { 1 };
            var arr = Array.CreateInstance(et, dims);
            H5Types.Read(d, false, H5.S_ALL, H5.S_ALL, arr, arr.LongLength);
            return arr;
        }
        finally { H5.H5Tclose(t); H5.H5Dclose(d); }
    }

    #endregion

    #region Parts of datasets

    /// <summary>Reads a block of a dataset into dest, with start and count per dimension.</summary>
    internal static void ReadBlock(long d, ulong[] start, ulong[] count, Array dest)
    {
        long n = count.Aggregate(1L, (a, b) => a * (long)b);
        if (n == 0) return;
        long fs = H5.H5Dget_space(d);
        long ms = H5.H5Screate_simple(count.Length, count, null);
        try
        {
            H5.Check(H5.H5Sselect_hyperslab(fs, 0, start, null, count, null), "select");
            H5Types.Read(d, false, ms, fs, dest, n);
        }
        finally { H5.H5Sclose(ms); H5.H5Sclose(fs); }
    }

    /// <summary>Start and count that select rows [startRow, startRow+numRows) of every column.</summary>
    static (ulong[] start, ulong[] count) RowBlock(ulong[] dims, long startRow, long numRows)
    {
        var start = new ulong[dims.Length];
        var count = (ulong[])dims.Clone();
        if (dims.Length == 0) return (start, count);
        start[0] = (ulong)startRow;
        count[0] = (ulong)numRows;
        return (start, count);
    }

    static long RowLength(ulong[] dims) => dims.Skip(1).Aggregate(1L, (a, b) => a * (long)b);

    /// <summary>Reads numRows rows from startRow into a rows x columns array.</summary>
    public void ReadRows<T>(string name, int startRow, int numRows, ref T[,] data)
    {
        long d = OpenDatasetId(name);
        try
        {
            var dims = DatasetDims(d);
            int cols = (int)RowLength(dims);
            if (data == null || data.GetLength(0) != numRows || data.GetLength(1) != cols) data = new T[numRows, cols];
            var (s, c) = RowBlock(dims, startRow, numRows);
            ReadBlock(d, s, c, data);
        }
        finally { H5.H5Dclose(d); }
    }

    /// <summary>Reads numRows rows from startRow, flattened row after row.</summary>
    public void ReadRows<T>(string name, int startRow, int numRows, ref T[] data)
    {
        long d = OpenDatasetId(name);
        try
        {
            var dims = DatasetDims(d);
            long n = numRows * RowLength(dims);
            if (data == null || data.Length != n) data = new T[n];
            var (s, c) = RowBlock(dims, startRow, numRows);
            ReadBlock(d, s, c, data);
        }
        finally { H5.H5Dclose(d); }
    }

    /// <summary>Reads numRows rows from startRow of an open dataset into a rows x columns array.</summary>
    public void ReadRows<T>(H5DatasetID dset, int startRow, int numRows, ref T[,] data)
    {
        CheckOpen();
        var dims = DatasetDims(dset.ID);
        int cols = (int)RowLength(dims);
        if (data == null || data.GetLength(0) != numRows || data.GetLength(1) != cols) data = new T[numRows, cols];
        var (s, c) = RowBlock(dims, startRow, numRows);
        ReadBlock(dset.ID, s, c, data);
    }

    /// <summary>Reads numRows rows from startRow of an open dataset, flattened row after row.</summary>
    public void ReadRows<T>(H5DatasetID dset, int startRow, int numRows, ref T[] data)
    {
        CheckOpen();
        var dims = DatasetDims(dset.ID);
        long n = numRows * RowLength(dims);
        if (data == null || data.Length != n) data = new T[n];
        var (s, c) = RowBlock(dims, startRow, numRows);
        ReadBlock(dset.ID, s, c, data);
    }

    /// <summary>Returns numRows rows from startRow as a rows x columns array.</summary>
    public T[,] ReadRows<T>(string name, int startRow, int numRows)
    {
        T[,] data = null;
        ReadRows(name, startRow, numRows, ref data);
        return data;
    }

    /// <summary>Reads one row of a 2-D dataset (or one value of a 1-D dataset).</summary>
    public void ReadRow<T>(string name, int row, ref T[] data) => ReadRows(name, row, 1, ref data);

    /// <summary>Reads one row of a dataset into a 1 x columns array.</summary>
    public void ReadRow<T>(string name, int row, ref T[,] data) => ReadRows(name, row, 1, ref data);

    public void ReadRowVB<T>(string name, int row, ref T[] data) => ReadRows(name, row, 1, ref data);

    /// <summary>Reads one row of an open dataset into buffer (buffer.Length values from column 0).</summary>
    public void ReadRow<T>(H5DatasetID dset, int row, Memory<T> buffer) where T : struct => ReadPartialRow(dset, row, 0, buffer);

    public void ReadRow<T>(H5DatasetID dset, int row, T[] buffer) where T : struct => ReadPartialRow(dset, row, 0, buffer.AsMemory());

    /// <summary>Reads one whole row of an open 2-D dataset into a new array.</summary>
    public void ReadRow<T>(H5DatasetID dset, int row, out T[] buffer) where T : struct
    {
        var dims = DatasetDims(dset.ID);
        buffer = new T[dims.Length > 1 ? (long)dims[^1] : 1];
        ReadPartialRow(dset, row, 0, buffer.AsMemory());
    }

    /// <summary>Reads buffer.Length values of one row, starting at column offset.</summary>
    public unsafe void ReadPartialRow<T>(H5DatasetID dset, int row, int offset, Memory<T> buffer) where T : struct
    {
        CheckOpen();
        var dims = DatasetDims(dset.ID);
        var start = new ulong[dims.Length];
        var count = new ulong[dims.Length];
        for (int i = 0; i < dims.Length; i++) count[i] = 1;
        start[0] = (ulong)row;
        if (dims.Length > 1) { start[dims.Length - 1] = (ulong)offset; count[dims.Length - 1] = (ulong)buffer.Length; }
        else { start[0] = (ulong)(row + offset); count[0] = (ulong)buffer.Length; }
        long fs = H5.H5Dget_space(dset.ID);
        var mdims = new[] { (ulong)buffer.Length };
        long ms = H5.H5Screate_simple(1, mdims, null);
        try
        {
            H5.Check(H5.H5Sselect_hyperslab(fs, 0, start, null, count, null), "select");
            using var pin = buffer.Pin();
            H5.Check(H5.H5Dread(dset.ID, H5Types.Native(typeof(T)), ms, fs, H5.P_DEFAULT, pin.Pointer), "read row");
        }
        finally { H5.H5Sclose(ms); H5.H5Sclose(fs); }
    }

    public void ReadPartialRow<T>(H5DatasetID dset, int row, int offset, T[] buffer) where T : struct => ReadPartialRow(dset, row, offset, buffer.AsMemory());

    /// <summary>Reads numCols columns from startCol of a 2-D dataset into a rows x numCols array.</summary>
    public void ReadColumns<T>(string name, int startCol, int numCols, ref T[,] data)
    {
        long d = OpenDatasetId(name);
        try
        {
            var dims = DatasetDims(d);
            if (dims.Length != 2) throw new IncorrectDimensionException(name, 2);
            int rows = (int)dims[0];
            if (data == null || data.GetLength(0) != rows || data.GetLength(1) != numCols) data = new T[rows, numCols];
            ReadBlock(d, new ulong[] { 0, (ulong)startCol }, new ulong[] { (ulong)rows, (ulong)numCols }, data);
        }
        finally { H5.H5Dclose(d); }
    }

    /// <summary>Reads the listed columns of a 2-D dataset into a rows x cols.Count array, in list order.</summary>
    public void ReadColumns<T>(string name, IList<int> cols, ref T[,] data)
    {
        long d = OpenDatasetId(name);
        try
        {
            var dims = DatasetDims(d);
            if (dims.Length != 2) throw new IncorrectDimensionException(name, 2);
            int rows = (int)dims[0];
            if (data == null || data.GetLength(0) != rows || data.GetLength(1) != cols.Count) data = new T[rows, cols.Count];
            var col = new T[rows];
            for (int j = 0; j < cols.Count; j++)
            {
                ReadBlock(d, new ulong[] { 0, (ulong)cols[j] }, new ulong[] { (ulong)rows, 1 }, col);
                for (int i = 0; i < rows; i++) data[i, j] = col[i];
            }
        }
        finally { H5.H5Dclose(d); }
    }

    /// <summary>Reads one column of a 2-D dataset.</summary>
    public void ReadColumn<T>(string name, int col, ref T[] data)
    {
        long d = OpenDatasetId(name);
        try
        {
            var dims = DatasetDims(d);
            if (dims.Length != 2) throw new IncorrectDimensionException(name, 2);
            int rows = (int)dims[0];
            if (data == null || data.Length != rows) data = new T[rows];
            ReadBlock(d, new ulong[] { 0, (ulong)col }, new ulong[] { (ulong)rows, 1 }, data);
        }
        finally { H5.H5Dclose(d); }
    }

    /// <summary>Reads one column of a 2-D dataset into a rows x 1 array.</summary>
    public void ReadColumn<T>(string name, int col, ref T[,] data) => ReadColumns(name, col, 1, ref data);

    /// <summary>
    /// Reads a jagged set stored as an info dataset (rows of start row and row count) and a values dataset
    /// (rows of values), handing each item's block of values rows to each, in order.
    /// </summary>
    public void ReadJagged(string infoDataset, string valuesDataset, Action<double[,]> each)
    {
        int[,] info = null;
        ReadDataset(infoDataset, ref info);
        double[,] values = null;
        ReadDataset(valuesDataset, ref values);
        int cols = values.GetLength(1);
        for (int i = 0; i < info.GetLength(0); i++)
        {
            int start = info[i, 0], count = info[i, 1];
            var item = new double[count, cols];
            for (int r = 0; r < count; r++)
                for (int c = 0; c < cols; c++) item[r, c] = values[start + r, c];
            each(item);
        }
    }

    #endregion

    #region Direct chunks

    /// <summary>
    /// Reads the chunk at chunk index chunkIdx (chunk coordinates, not element offsets) into buffer, which holds
    /// one whole chunk in row-major order. Unfiltered chunks are read as stored; filtered or unwritten chunks
    /// are read through the dataset (values beyond the dataset's extent stay default).
    /// </summary>
    public unsafe void ReadChunkDirect<T>(H5DatasetID dset, int[] chunkIdx, Memory<T> buffer) where T : struct
    {
        CheckOpen();
        var chunk = ChunkDims(dset.ID) ?? DatasetDims(dset.ID);
        var offset = new ulong[chunk.Length];
        for (int i = 0; i < chunk.Length; i++) offset[i] = (ulong)chunkIdx[i] * chunk[i];
        long chunkElems = chunk.Aggregate(1L, (a, b) => a * (long)b);
        if (buffer.Length < chunkElems) throw new ArgumentException("The buffer is smaller than one chunk.", nameof(buffer));
        using var pin = buffer.Pin();

        long dcpl = H5.H5Dget_create_plist(dset.ID);
        int nfilters = H5.H5Pget_nfilters(dcpl);
        H5.H5Pclose(dcpl);
        long ft = H5.H5Dget_type(dset.ID);
        bool sameType = H5Types.Native(typeof(T)) is long nt && nt > 0 && (int)H5.H5Tget_size(ft) == System.Runtime.CompilerServices.Unsafe.SizeOf<T>() && H5Types.ToClr(ft) == (typeof(T).IsEnum ? Enum.GetUnderlyingType(typeof(T)) : typeof(T));
        H5.H5Tclose(ft);
        if (nfilters == 0 && sameType && ChunkDims(dset.ID) != null)
        {
            uint mask = 0;
            if (Chunking.Advanced.read_chunk(dset.ID, H5.P_DEFAULT, offset, ref mask, (nint)pin.Pointer) >= 0) return;
        }

        // Read the part of the chunk inside the dataset through a hyperslab into the chunk-shaped buffer.
        buffer.Span.Slice(0, (int)chunkElems).Clear();
        var dims = DatasetDims(dset.ID);
        var count = new ulong[chunk.Length];
        for (int i = 0; i < chunk.Length; i++)
        {
            if (offset[i] >= dims[i]) return;
            count[i] = Math.Min(chunk[i], dims[i] - offset[i]);
        }
        long fs = H5.H5Dget_space(dset.ID);
        long ms = H5.H5Screate_simple(chunk.Length, chunk, null);
        try
        {
            H5.Check(H5.H5Sselect_hyperslab(fs, 0, offset, null, count, null), "select chunk");
            H5.Check(H5.H5Sselect_hyperslab(ms, 0, new ulong[chunk.Length], null, count, null), "select chunk");
            H5.Check(H5.H5Dread(dset.ID, H5Types.Native(typeof(T)), ms, fs, H5.P_DEFAULT, pin.Pointer), "read chunk");
        }
        finally { H5.H5Sclose(ms); H5.H5Sclose(fs); }
    }

    public void ReadChunkDirect<T>(H5DatasetID dset, int[] chunkIdx, T[] buffer) where T : struct => ReadChunkDirect(dset, chunkIdx, buffer.AsMemory());

    /// <summary>Reads one whole chunk into a new array.</summary>
    public void ReadChunkDirect<T>(H5DatasetID dset, int[] chunkIdx, out T[] buffer) where T : struct
    {
        var chunk = ChunkDims(dset.ID) ?? DatasetDims(dset.ID);
        buffer = new T[chunk.Aggregate(1L, (a, b) => a * (long)b)];
        ReadChunkDirect(dset, chunkIdx, buffer.AsMemory());
    }

    /// <summary>The ByRef array form of ReadChunkDirect for Visual Basic callers.</summary>
    public void ReadChunkDirectVB<T>(H5DatasetID dset, int[] chunkIdx, ref T[] buffer) where T : struct
    {
        var chunk = ChunkDims(dset.ID) ?? DatasetDims(dset.ID);
        long n = chunk.Aggregate(1L, (a, b) => a * (long)b);
        if (buffer == null || buffer.Length < n) buffer = new T[n];
        ReadChunkDirect(dset, chunkIdx, buffer.AsMemory());
    }

    /// <summary>Reads one whole chunk of a 2-D dataset into a chunk-shaped 2-D array (rows x columns of the chunk).</summary>
    public void ReadChunkDirectVB<T>(H5DatasetID dset, int[] chunkIdx, ref T[,] buffer) where T : struct
    {
        var chunk = ChunkDims(dset.ID) ?? DatasetDims(dset.ID);
        if (chunk.Length != 2) throw new IncorrectDimensionException(dset.DatasetName, 2);
        if (buffer == null || buffer.GetLength(0) != (int)chunk[0] || buffer.GetLength(1) != (int)chunk[1])
            buffer = new T[chunk[0], chunk[1]];
        var flat = new T[buffer.Length];
        ReadChunkDirect(dset, chunkIdx, flat.AsMemory());
        MemoryMarshal.AsBytes(flat.AsSpan()).CopyTo(MemoryMarshal.CreateSpan(ref MemoryMarshal.GetArrayDataReference(buffer), buffer.Length * System.Runtime.CompilerServices.Unsafe.SizeOf<T>()));
    }

    #endregion
}
