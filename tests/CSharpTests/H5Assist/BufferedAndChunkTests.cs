/*
 * Tests the H5Assist VB helpers. They cover buffered writers and readers that stream numeric and
 * string rows, direct chunk writes and reads, copying a dataset into column chunks, and
 * rechunking. TempH5 supplies each test's file.
 */
using H5Assist.VB;

namespace CSharpTests.H5Assist;

public class BufferedAndChunkTests
{
    [Fact]
    public void BufferedWriterAndReaderStreamRows()
    {
        using var tmp = new TempH5();
        string f = tmp.File();
        using (var w = new H5Writer(f))
        {
            // Each AddRow writes one (X, Y) pair; row i holds (i, -i).
            using (var bw = new HDFBufferedWriter<double>(w, "Points", 0, 2, "Point", "X", "Y"))
                for (int i = 0; i < 5000; i++) bw.AddRow(i, -i);
            using (var sw = new HDFBufferedStringWriter(w, "Names", 2, 4, "Feature", "Name"))
            {
                sw.AddRow("abcd");
                sw.AddRow("é");
            }
        }
        using var r = new H5Reader(f);
        string[] cols = null;
        // The column names given to the writer are stored as the "Column" attribute.
        r.ReadAttribute("Points", "Column", ref cols);
        Assert.Equal(new[] { "X", "Y" }, cols);
        using var br = new HDFBufferedReader<double>(r, "Points");
        Assert.Equal((5000, 2), (br.Rows, br.Cols));
        double x = 0, y = 0;
        // 4098 reads leave x and y holding row 4097, which checks the values carried over a long
        // stream.
        for (int i = 0; i <= 4097; i++) br.ReadRow(ref x, ref y);
        Assert.Equal((4097.0, -4097.0), (x, y));
        double[] row = null;
        // This read continues at the next row, 4098, and fills an array instead of separate
        // values.
        br.ReadRow(ref row);
        Assert.Equal(new[] { 4098.0, -4098.0 }, row);
        using var sr = new HDFBufferedStringReader(r, "Names");
        string s = null;
        sr.ReadRow(ref s); sr.ReadRow(ref s);
        Assert.Equal("é", s);
        // The dataset has two rows, so a third read throws.
        Assert.Throws<EndOfStreamException>(() => sr.ReadRow(ref s));
    }

    [Fact]
    public void DirectChunksAreWrittenAndReadBack()
    {
        using var tmp = new TempH5();
        using var w = new global::H5Assist.H5Writer(tmp.File());
        using (var d = w.CreateAndOpen2dExtendibleDataset<int>("Chunked", 2, 3))
        {
            // The extent grows to 3 rows before the chunks are written.
            w.SetExtent(d, 3, 3);
            w.WriteChunkDirect(d, new[] { 0, 0 }, new[] { 1, 2, 3, 4, 5, 6 });
            // Chunk index {1, 0} covers rows 2 and 3; row 3 is beyond the 3-row extent, so only 7,
            // 8, 9 appear in the dataset.
            w.WriteChunkDirect(d, new[] { 1, 0 }, new[] { 7, 8, 9, 0, 0, 0 });
            var buf = new int[6];
            w.ReadChunkDirect(d, new[] { 1, 0 }, buf.AsMemory());
            Assert.Equal(new[] { 7, 8, 9, 0, 0, 0 }, buf);
        }
        int[,] all = null;
        w.ReadDataset("Chunked", ref all);
        Assert.Equal(new[,] { { 1, 2, 3 }, { 4, 5, 6 }, { 7, 8, 9 } }, all);

        // A compressed, contiguous-written dataset is read chunk-wise through the dataset.
        w.WriteArray("Big", Enumerable.Range(0, 100000).Select(i => (float)i).ToArray());
        var chunk = w.GetChunkSize("Big");
        using var big = w.OpenDataset("Big");
        w.ReadChunkDirect(big, new[] { 1 }, out float[] second);
        // Element i of "Big" holds i, so the first element of chunk 1 equals the chunk length
        // chunk[0].
        Assert.Equal((float)chunk[0], second[0]);
    }
    [Fact]
    public void TransposeStoresColumnChunksReadBackWhole()
    {
        using var tmp = new TempH5();
        using var w = new H5Writer(tmp.File());
        var grid = new float[4, 5];
        for (int r = 0; r < 4; r++) for (int c = 0; c < 5; c++) grid[r, c] = r * 10 + c;
        w.WriteArray("ByRow", grid);
        // Each chunk of the copy holds all 4 rows and 2 columns.
        w.TransposeToColumnChunkingVB<float>("ByRow", w, "ByCol", 2);
        Assert.Equal(new long[] { 4, 2 }, w.GetChunkSize("ByCol"));
        using var d = w.OpenDataset("ByCol");
        float[,] chunk = null;
        // Chunk {0, 2} covers columns 4 and 5; only column 4 exists, so its values 4, 14, 24, 34
        // come with zero padding.
        w.ReadChunkDirectVB(d, new[] { 0, 2 }, ref chunk);
        Assert.Equal(new float[,] { { 4, 0 }, { 14, 0 }, { 24, 0 }, { 34, 0 } }, chunk);
        // Rechunking to 3 rows by every column leaves the data unchanged, as the read below shows.
        w.Rechunk2D<float>("ByCol", 3);
        Assert.Equal(new long[] { 3, 5 }, w.GetChunkSize("ByCol"));
        float[,] back = null; w.ReadDataset("ByCol", ref back);
        Assert.Equal(grid, back);
    }
}
