/*
 * Round-trip checks for H5Assist. Each test writes datasets or attributes to a temporary HDF5 file
 * with H5Writer and ends the writer's using block. It then opens the same path with H5Reader and
 * compares the values, the shapes and the .NET types the reader reports.
 */
using H5Assist;

namespace CSharpTests.H5Assist;

public class DatasetAttributeTests
{
    [Fact]
    public void NumericAndStringDatasetsRoundTrip()
    {
        using var tmp = new TempH5();
        string f = tmp.File();
        using (var w = new H5Writer(f))
        {
            // The values sit at the edges of their types. 3e10 needs 25 significant bits, so it is
            // not exact as a float. int.MinValue, long.MinValue and byte 255 would change if the
            // sign or the width were lost.
            w.WriteArray("Data/doubles", new[] { 1.5, -2.25, 3e10 });
            w.WriteArray("Data/floats", new float[,] { { 1, 2, 3 }, { 4, 5, 6 } });
            w.WriteArray("Data/ints", new[] { int.MinValue, 0, int.MaxValue });
            w.WriteArray("Data/longs", new[] { long.MinValue, 7L });
            w.WriteArray("Data/bytes", new byte[] { 0, 255 });
            w.WriteArray("Data/shorts", new short[] { -3, 3 });
            // The empty middle string checks that an empty entry keeps its slot in the array.
            w.WriteArray("Data/names", new[] { "Alpha", "", "Gamma ray" });
        }
        using var r = new H5Reader(f);
        // Each target array starts as null, and the reader fills the ref argument with a new
        // array.
        double[] d = null; r.ReadDataset("Data/doubles", ref d);
        Assert.Equal(new[] { 1.5, -2.25, 3e10 }, d);
        // The dataset was written without a leading slash but is read with one, so both path forms
        // name the same dataset.
        float[,] fl = null; r.ReadDataset("/Data/floats", ref fl);
        // fl[1, 2] is the last cell, 6, so the 2 x 3 layout comes back in row order.
        Assert.Equal(6f, fl[1, 2]);
        Assert.Equal(new long[] { 2, 3 }, r.GetDatasetDimensions("Data/floats"));
        int[] i = null; r.ReadDataset("Data/ints", ref i);
        Assert.Equal(int.MinValue, i[0]);
        long[] l = null; r.ReadDataset("Data/longs", ref l);
        Assert.Equal(long.MinValue, l[0]);
        byte[] b = null; r.ReadDataset("Data/bytes", ref b);
        Assert.Equal(255, b[1]);
        short[] s = null; r.ReadDataset("Data/shorts", ref s);
        Assert.Equal(-3, s[0]);
        // A short dataset read into double[] is converted: the stored 3 comes back as 3.0.
        double[] conv = null; r.ReadDataset("Data/shorts", ref conv);
        Assert.Equal(3.0, conv[1]);
        string[] names = null; r.ReadDataset("Data/names", ref names);
        Assert.Equal(new[] { "Alpha", "", "Gamma ray" }, names);
        Assert.Equal(typeof(string), r.GetDatasetType("Data/names"));
        Assert.Equal(typeof(float), r.GetDatasetType("Data/floats"));
    }

    [Fact]
    public void AttributesOfEveryKindRoundTrip()
    {
        using var tmp = new TempH5();
        string f = tmp.File();
        using (var w = new H5Writer(f))
        {
            w.CreateGroup("G");
            w.WriteAttribute("G", "Title", "My plan");
            w.WriteAttribute("G", "Count", 42);
            w.WriteAttribute("G", "Ratio", 0.5f);
            w.WriteAttribute("G", "Extents", new[] { 1.0, 2.0, 3.0, 4.0 });
            w.WriteAttribute("G", "Columns", new[] { "X", "Y" });
            w.WriteAttribute("G", "Hash", new byte[] { 9, 8, 7 });
            // "/" names the root group, which takes attributes like any other group.
            w.WriteAttribute("/", "Enabled", true);
            // Gone is written and then deleted at once. Later checks see it as absent: it is not
            // listed, the Try read gives false and the strict read throws.
            w.WriteAttribute("G", "Gone", 1);
            w.DeleteAttribute("G", "Gone");
        }
        using var r = new H5Reader(f);
        Assert.Equal("My plan", r.TryReadStringAttributeScalar("G", "Title"));
        Assert.Equal("none", r.TryReadStringAttributeScalar("G", "Missing", "none"));
        Assert.Equal(42, r.ReadAttributeScalar<int>("G", "Count"));
        Assert.Equal(0.5f, r.TryReadSingleAttributeScalar("G", "Ratio"));
        // For a missing name this Try reader returns NaN instead of throwing.
        Assert.True(float.IsNaN(r.TryReadSingleAttributeScalar("G", "Missing")));
        double[] ext = null; r.ReadAttribute("G", "Extents", ref ext);
        Assert.Equal(4.0, ext[3]);
        string[] cols = null; r.ReadAttribute("G", "Columns", ref cols);
        Assert.Equal(new[] { "X", "Y" }, cols);
        byte[] hash = null;
        Assert.True(r.TryReadAttribute("G", "Hash", ref hash));
        Assert.Equal(new byte[] { 9, 8, 7 }, hash);
        bool enabled = false;
        Assert.True(r.TryReadAttributeScalar("/", "Enabled", ref enabled) && enabled);
        // The bool attribute reports bool as its type and gives true through ReadAllAttributes,
        // yet reading it as int gives 1.
        Assert.Equal(typeof(bool), r.GetAttributeNamesAndTypes("/")["Enabled"]);
        Assert.Equal(1, r.ReadAttributeScalar<int>("/", "Enabled"));
        Assert.Equal(true, r.ReadAllAttributes("/")["Enabled"]);
        int missing = -1;
        Assert.False(r.TryReadAttributeScalar("G", "Gone", ref missing));
        // Names come back sorted, not in writing order (Title, Count, Ratio, ...), and the deleted
        // Gone is left out.
        Assert.Equal(new[] { "Columns", "Count", "Extents", "Hash", "Ratio", "Title" }, r.GetAttributeNames("G"));
        var all = r.ReadAllAttributes("G");
        Assert.Equal("My plan", all["Title"]);
        // ReadAllAttributes returns object values, so an array attribute needs a cast back to
        // double[].
        Assert.Equal(new[] { 1.0, 2.0, 3.0, 4.0 }, (double[])all["Extents"]);
        Assert.Throws<AttributeNotFoundException>(() => r.ReadAttributeScalar<int>("G", "Gone"));
    }
}
