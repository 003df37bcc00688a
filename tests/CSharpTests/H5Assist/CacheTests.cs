/*
 * Tests the H5Assist caches. These are row and column caches over extendible datasets, the VB
 * CacheCollection that shares caches per file, an indexed cache that joins info rows with a values
 * array, and an append cache. WriteGrid builds the file most tests share.
 */
using H5Assist.Caching.VB;
using H5Assist.VB;

namespace CSharpTests.H5Assist;

public class CacheTests
{
    /// <summary>
    /// Writes the same 10 by 6 grid, where cell (r, c) holds r * 100 + c, into "ByRow" and "ByCol",
    /// created with different shape arguments. It also writes "Info", whose rows are start and
    /// count pairs into "Values", and "Values" itself, where element i holds i * 1.5.
    /// </summary>
    static string WriteGrid(TempH5 tmp)
    {
        string f = tmp.File();
        using var w = new H5Writer(f);
        var grid = new float[10, 6];
        for (int r = 0; r < 10; r++) for (int c = 0; c < 6; c++) grid[r, c] = r * 100 + c;
        w.Create2dExtendibleDataset<float>("ByRow", 4, 6);
        w.AddRows("ByRow", grid);
        w.Create2dExtendibleDataset<float>("ByCol", 10, 4);
        w.AddRows("ByCol", grid);
        w.WriteArray("Info", new int[,] { { 0, 3 }, { 3, 5 }, { 8, 2 } });
        w.Create1dExtendibleDataset<double>("Values", 4);
        w.AddElements("Values", Enumerable.Range(0, 10).Select(i => i * 1.5).ToArray());
        return f;
    }

    [Fact]
    public void RowAndColumnCachesReturnLinesAcrossChunks()
    {
        using var tmp = new TempH5();
        string f = WriteGrid(tmp);

        using var rows = new global::H5Assist.Caching.H5RowCache<float>(f);
        var buf = new float[6];
        // Row 9, the last row, is read first, then row 1 from earlier in the dataset.
        rows.GetRow("ByRow", 9, buf);
        Assert.Equal(new float[] { 900, 901, 902, 903, 904, 905 }, buf);
        rows.GetRow("ByRow", 1, buf);
        Assert.Equal(101f, buf[1]);
        // The row cache refuses the column-shaped dataset with a plain Exception, since
        // Assert.Throws matches the exact type.
        Assert.Throws<Exception>(() => rows.GetRow("ByCol", 0, buf));

        using var cols = new global::H5Assist.Caching.H5ColumnCache<float>(f, keepHandleOpen: true);
        var col = new float[10];
        cols.GetColumn("ByCol", 5, col);
        Assert.Equal(Enumerable.Range(0, 10).Select(r => r * 100f + 5), col);

        var collection = new CacheCollection();
        var vbRows = collection.GetRowCache<float>(f);
        // The collection hands back the same cache instance for the same file.
        Assert.Same(vbRows, collection.GetRowCache<float>(f));
        Assert.Equal(new float[] { 500, 501, 502, 503, 504, 505 }, vbRows.EnsureGetRow("ByRow", 5));
        var vbCols = collection.GetColumnCache<float>(f);
        Assert.Equal(904f, vbCols.EnsureGetColumn("ByCol", 4)[9]);
        // The grid has rows 0 to 9, so row 10 is out of range.
        Assert.Throws<IndexOutOfRangeException>(() => vbRows.EnsureGetRow("ByRow", 10));
        collection.Clear();
        // Clear empties the datasets of caches already handed out.
        Assert.Empty(vbRows.Datasets);
    }

    [Fact]
    public void IndexedCacheJoinsItemValuesAcrossLines()
    {
        using var tmp = new TempH5();
        string f = WriteGrid(tmp);
        var cache = new H5IndexedCache1D<double>(f);
        cache.AddDataset("Info", "Values");
        int info = cache.GetInfoIndex("Info"), values = cache.GetValuesIndex("Values");
        int[] infoRow = null;
        // Info row 1 is (3, 5), so the item is elements 3 to 7 of Values: 4.5, 6, 7.5, 9, 10.5.
        Assert.Equal(new[] { 4.5, 6, 7.5, 9, 10.5 }, cache.Item(info, values, 1, ref infoRow));
        Assert.Equal(new[] { 3, 5 }, infoRow);
        // Info row 2 is (8, 2), giving elements 8 and 9: 12 and 13.5.
        Assert.Equal(new[] { 12, 13.5 }, cache.Item(info, values, 2, ref infoRow));
    }

    [Fact]
    public void AppendCacheWritesFullChunksAndServesRows()
    {
        using var tmp = new TempH5();
        string f = tmp.File();
        using (var w = new global::H5Assist.H5Writer(f))
        using (var append = new global::H5Assist.Caching.H5AppendCache<int>(w, "Appended", 2, 3))
        {
            // Five rows of three columns; row r holds r, r * 10, r * 100.
            for (int r = 0; r < 5; r++) append.AddRow(new[] { r, r * 10, r * 100 });
            var row = new int[3];
            append.GetRow(1, row);
            Assert.Equal(new[] { 1, 10, 100 }, row);
            // Row 4, the last one added, is served as well as the earlier row 1.
            append.GetRow(4, row);
            Assert.Equal(new[] { 4, 40, 400 }, row);
        }
        using var r2 = new H5Reader(f);
        int[,] all = null;
        r2.ReadDataset("Appended", ref all);
        // After the cache and writer are disposed, the file holds all five rows.
        Assert.Equal(5, all.GetLength(0));
        Assert.Equal(300, all[3, 2]);
    }

    [Fact]
    public void IndexedCacheGivesAnEmptyItemAtTheStartOfALine()
    {
        using var tmp = new TempH5();
        string f = tmp.File();
        using (var w = new H5Writer(f))
        {
            // Row 1 is (4, 0), an empty item, and row 2 starts at the same element 4.
            w.WriteArray("Info", new int[,] { { 0, 4 }, { 4, 0 }, { 4, 2 } });
            w.Create1dExtendibleDataset<double>("Values", 4);
            w.AddElements("Values", Enumerable.Range(0, 6).Select(i => i * 1.5).ToArray());
        }
        var cache = new H5IndexedCache1D<double>(f);
        cache.AddDataset("Info", "Values");
        int info = cache.GetInfoIndex("Info"), values = cache.GetValuesIndex("Values");
        int[] infoRow = null;
        // A count of 0 yields an empty item.
        Assert.Empty(cache.Item(info, values, 1, ref infoRow));
        // Elements 4 and 5 of Values are 4 * 1.5 = 6 and 5 * 1.5 = 7.5.
        Assert.Equal(new[] { 6, 7.5 }, cache.Item(info, values, 2, ref infoRow));
    }
}
