using H5Assist.Identifiers;
using H5Assist.Native;

namespace H5Assist.VB;

/// <summary>
/// Writes a 2-D dataset one row at a time, buffering rows and appending them in blocks. The dataset is
/// created (replacing one of the same name) with a "Row" attribute naming what a row is and a "Column"
/// attribute naming the columns. expectedRows only sizes the chunks; 0 means unknown.
/// </summary>
public class HDFBufferedWriter<T> : IDisposable where T : struct
{
    const int BlockRows = 4096;
    readonly H5Writer _hw;
    readonly int _cols;
    readonly List<T> _buffer = new();
    int _flushedRows;

    public string DatasetName { get; }
    public int RowsWritten { get; private set; }

    public HDFBufferedWriter(H5Writer hw, string datasetName, int expectedRows, int cols, string rowName, params string[] colNames)
    {
        _hw = hw;
        _cols = cols;
        DatasetName = datasetName;
        int rowBytes = Math.Max(1, cols * (typeof(T) == typeof(bool) ? 1 : System.Runtime.InteropServices.Marshal.SizeOf<T>()));
        int chunkRows = Math.Max(1, Math.Min(expectedRows > 0 ? expectedRows : BlockRows, 64 * 1024 / rowBytes));
        hw.Create2dExtendibleDataset<T>(datasetName, chunkRows, Math.Max(1, cols));
        long d = hw.OpenDatasetIdInternal(datasetName);
        H5.H5Dset_extent(d, new ulong[] { 0, (ulong)cols });
        H5.H5Dclose(d);
        if (rowName != null) hw.WriteAttribute(datasetName, "Row", rowName);
        if (colNames != null && colNames.Length > 0) hw.WriteAttribute(datasetName, "Column", colNames);
    }

    /// <summary>Adds one row; missing trailing values are written as zero.</summary>
    public void AddRow(params T[] values)
    {
        for (int c = 0; c < _cols; c++) _buffer.Add(c < values.Length ? values[c] : default);
        RowsWritten++;
        if (RowsWritten - _flushedRows >= BlockRows) Flush();
    }

    public void Flush()
    {
        int n = RowsWritten - _flushedRows;
        if (n == 0) return;
        _hw.AddRows(DatasetName, _buffer.ToArray(), n, _flushedRows);
        _buffer.Clear();
        _flushedRows = RowsWritten;
    }

    public void Dispose() => Flush();
}

/// <summary>
/// Reads a 2-D (or 1-D) dataset one row at a time, from the first row on, fetching blocks of rows.
/// </summary>
public class HDFBufferedReader<T> : IDisposable where T : struct
{
    const int BlockRows = 4096;
    T[] _block;
    int _blockStart = -1, _blockRows;
    int _next;

    public H5Assist.H5Reader HR { get; }
    public string DatasetName { get; }
    public int Rows { get; }
    public int Cols { get; }

    public HDFBufferedReader(H5Assist.H5Reader hr, string datasetName)
    {
        HR = hr;
        DatasetName = datasetName;
        var dims = hr.GetDatasetDimensions(datasetName);
        Rows = dims.Length > 0 ? (int)dims[0] : 0;
        Cols = dims.Length > 1 ? (int)dims.Skip(1).Aggregate(1L, (a, b) => a * b) : 1;
    }

    /// <summary>Rows read so far.</summary>
    public int RowsRead => _next;

    T[] NextRow()
    {
        if (_next >= Rows) throw new EndOfStreamException($"All {Rows} rows of {DatasetName} have been read.");
        if (_blockStart < 0 || _next >= _blockStart + _blockRows)
        {
            _blockStart = _next;
            _blockRows = Math.Min(BlockRows, Rows - _next);
            HR.ReadRows(DatasetName, _blockStart, _blockRows, ref _block);
        }
        var row = new T[Cols];
        Array.Copy(_block, (long)(_next - _blockStart) * Cols, row, 0, Cols);
        _next++;
        return row;
    }

    /// <summary>Reads the next row into values (a new array when values is missing or of another length).</summary>
    public void ReadRow(ref T[] values)
    {
        var r = NextRow();
        if (values == null || values.Length != r.Length) values = r;
        else Array.Copy(r, values, r.Length);
    }

    public void ReadRow(ref T v0) { var r = NextRow(); v0 = r[0]; }
    public void ReadRow(ref T v0, ref T v1) { var r = NextRow(); v0 = r[0]; v1 = r[1]; }
    public void ReadRow(ref T v0, ref T v1, ref T v2) { var r = NextRow(); v0 = r[0]; v1 = r[1]; v2 = r[2]; }
    public void ReadRow(ref T v0, ref T v1, ref T v2, ref T v3) { var r = NextRow(); v0 = r[0]; v1 = r[1]; v2 = r[2]; v3 = r[3]; }

    public void Dispose() => _block = null;
}

/// <summary>Writes a 1-D dataset of fixed-length strings one value at a time.</summary>
public class HDFBufferedStringWriter : IDisposable
{
    readonly H5Writer _hw;
    readonly List<string> _values = new();
    readonly int _maxLength;
    readonly string _rowName, _colName;

    public string DatasetName { get; }
    public int RowsWritten => _values.Count;

    public HDFBufferedStringWriter(H5Writer hw, string datasetName, int expectedRows, int maxLength, string rowName, string colName)
    {
        _hw = hw;
        DatasetName = datasetName;
        _maxLength = Math.Max(1, maxLength);
        _rowName = rowName;
        _colName = colName;
        _values.Capacity = Math.Max(0, expectedRows);
    }

    public void AddRow(string value) => _values.Add(value ?? "");

    /// <summary>Writes the dataset.</summary>
    public void Dispose()
    {
        if (_hw.IsDisposed) return;
        _hw.WriteFixedStrings(DatasetName, _values, _maxLength);
        if (_rowName != null) _hw.WriteAttribute(DatasetName, "Row", _rowName);
        if (_colName != null) _hw.WriteAttribute(DatasetName, "Column", _colName);
        _values.Clear();
    }
}

/// <summary>Reads a 1-D string dataset one value at a time.</summary>
public class HDFBufferedStringReader : IDisposable
{
    readonly string[] _values;
    int _next;

    public string DatasetName { get; }
    public int Rows => _values.Length;

    public HDFBufferedStringReader(H5Assist.H5Reader hr, string datasetName)
    {
        DatasetName = datasetName;
        string[] v = null;
        hr.ReadDataset(datasetName, ref v);
        _values = v;
    }

    public void ReadRow(ref string value)
    {
        if (_next >= _values.Length) throw new EndOfStreamException($"All {Rows} rows of {DatasetName} have been read.");
        value = _values[_next++];
    }

    public void Dispose() { }
}

/// <summary>
/// Fills an existing 1-D compound dataset column by column and writes all rows when disposed.
/// </summary>
public class CompoundWriter : IDisposable
{
    readonly H5Writer _hw;
    readonly string _dataset;
    readonly int _rows;
    readonly byte[] _records;

    /// <summary>The field layout of the dataset.</summary>
    public CompoundTypeDefinition DataType { get; }

    public CompoundWriter(H5Writer hw, string dataset, int rowCount)
    {
        _hw = hw;
        _dataset = dataset;
        _rows = rowCount;
        DataType = hw.GetCompoundType(dataset);
        _records = new byte[Math.Max(1, rowCount * DataType.Size)];
    }

    /// <summary>Sets the values of field columnIndex for the first values.Length rows.</summary>
    public void WriteColumn<T>(int columnIndex, T[] values)
    {
        var f = DataType.Fields[columnIndex];
        for (int i = 0; i < Math.Min(_rows, values.Length); i++)
            CompoundTypeDefinition.Put(f, _records, i * DataType.Size, values[i]);
    }

    /// <summary>Sets a column from an array of any element type (converted to the field's type).</summary>
    public void WriteColumn(int columnIndex, Array values)
    {
        var f = DataType.Fields[columnIndex];
        for (int i = 0; i < Math.Min(_rows, values.Length); i++)
            CompoundTypeDefinition.Put(f, _records, i * DataType.Size, values.GetValue(i));
    }

    public void Dispose()
    {
        if (_hw.IsDisposed) return;
        _hw.WriteCompoundRecords(_dataset, DataType, _records, _rows, 0);
    }
}
