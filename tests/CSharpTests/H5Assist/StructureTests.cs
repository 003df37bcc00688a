/*
 * Tests of file structure through H5Assist. Groups are created along with their parents, then
 * listed, renamed and deleted. Objects and attributes are copied between files, and a file shrinks
 * after a delete followed by a squeeze. Compound datasets are written by element and by column,
 * and extendible datasets grow by rows, columns and elements. Both H5Assist and H5Assist.VB define
 * H5Writer, and the enclosing namespace is CSharpTests.H5Assist, so the types are named with
 * global::.
 */
using H5Assist;
using H5Assist.Identifiers;
using H5Assist.VB;

namespace CSharpTests.H5Assist;

public class StructureTests
{
    [Fact]
    public void GroupsAreCreatedListedRenamedAndDeleted()
    {
        using var tmp = new TempH5();
        using var w = new global::H5Assist.H5Writer(tmp.File());
        // Creating the nested group also creates Geometry and 2D Flow Areas, as the group listing
        // below shows.
        w.CreateGroup("Geometry/2D Flow Areas/Mesh A");
        w.CreateGroup("Geometry/Cross Sections");
        w.WriteArray("Geometry/Cross Sections/Stations", new[] { 1f, 2f });
        Assert.True(w.ExistsAsGroup("/Geometry/2D Flow Areas/"));
        Assert.False(w.ExistsAsDataset("Geometry/2D Flow Areas"));
        // A path whose parent is missing gives false rather than an error.
        Assert.False(w.ExistsAsGroup("Geometry/Missing/Deeper"));
        Assert.Equal(new[] { "2D Flow Areas", "Cross Sections" }, w.GetGroupNames("Geometry"));
        Assert.Equal(new[] { "Stations" }, w.GetDatasetNames("Geometry/Cross Sections"));
        // GetGroupNames returns leaf names, while the fully qualified form starts at the root with
        // "/".
        Assert.Equal(new[] { "/Geometry/2D Flow Areas", "/Geometry/Cross Sections" },
            w.GetFullyQualifiedGroupNames("Geometry"));

        // Renaming moves the group's datasets along with it.
        w.RenameGroup("Geometry/Cross Sections", "Geometry/XS");
        Assert.True(w.ExistsAsDataset("Geometry/XS/Stations"));
        Assert.False(w.ExistsAsGroup("Geometry/Cross Sections"));

        w.Delete("Geometry/2D Flow Areas");
        // Deleting a path that does not exist is not an error.
        w.Delete("Geometry/Not There");
        Assert.Equal(new[] { "XS" }, w.GetGroupNames("Geometry"));
    }

    [Fact]
    public void ObjectsAreCopiedBetweenFilesAndFilesSqueezed()
    {
        using var tmp = new TempH5();
        string a = tmp.File("a.h5"), b = tmp.File("b.h5");
        using (var w = new global::H5Assist.H5Writer(a))
        {
            // The large dataset makes up most of the file, so after it is deleted, Squeeze has to
            // bring the file below half its size.
            w.WriteArray("Geometry/Big", Enumerable.Range(0, 50000).Select(i => Math.Sin(i)).ToArray());
            w.WriteArray("Geometry/Tail", new[] { 1 });
            w.WriteArray("Geometry/Keep", new[] { 1, 2, 3 });
            w.WriteAttribute("/", "File Type", "GARNEMEX-RAS Geometry");
            w.WriteAttribute("Geometry", "Title", "g1");
        }
        using (var r = new global::H5Assist.H5Reader(a))
        using (var w = new global::H5Assist.H5Writer(b))
        {
            // The copy lands under a new parent in the other file and brings the group's Title
            // attribute along. Root attributes are copied by the separate call below.
            r.CopyTo(w, "Geometry", "Copied/Geometry");
            r.CopyAttributesTo(w, "/", "/");
        }
        using (var w = new global::H5Assist.H5Writer(a)) w.Delete("Geometry/Big");
        // The size is taken after the delete, so the shrink checked below comes from Squeeze
        // alone.
        long before = new FileInfo(a).Length;
        global::H5Assist.VB.H5Writer.Squeeze(a);
        Assert.True(new FileInfo(a).Length < before / 2);
        foreach (var f in new[] { a, b })
        {
            using var r = new global::H5Assist.H5Reader(f);
            string g = f == a ? "Geometry" : "Copied/Geometry";
            int[] keep = null; r.ReadDataset(g + "/Keep", ref keep);
            Assert.Equal(new[] { 1, 2, 3 }, keep);
            Assert.Equal("g1", r.TryReadStringAttributeScalar(g, "Title"));
            Assert.Equal("GARNEMEX-RAS Geometry", r.TryReadStringAttributeScalar("/", "File Type"));
        }
    }

    [Fact]
    public void CompoundDatasetsRoundTripByElementAndByColumn()
    {
        using var tmp = new TempH5();
        string f = tmp.File();
        using (var w = new global::H5Assist.H5Writer(f))
        {
            var def = new CompoundTypeDefinition();
            def.AddStringField("Name", 8);
            def.AddField<int>("ID");
            def.AddField(typeof(double), "Value");
            def.AddField<bool>("Permanent");
            w.Create1DCompoundDataset("Tables/Rows", 10, def);
            w.AddCompoundElement("Tables/Rows", "first", 1, 1.5, true);
            // The trailing Permanent field is left out here and reads back as false in the checks
            // below.
            w.AddCompoundElement("Tables/Rows", "second", 2, -2.5);

            w.Create1DCompoundDataset("Tables/Columns", 10, def);
            // Three rows are written column by column. Name's index is looked up by name, the
            // other columns are given as 1 and 2, and Permanent is never written.
            using (var cw = new CompoundWriter(w, "Tables/Columns", 3))
            {
                cw.WriteColumn(cw.DataType.ColumnIndex("Name"), new[] { "a", "bb", "ccc" });
                cw.WriteColumn(1, new[] { 7, 8, 9 });
                cw.WriteColumn(2, new[] { 0.1, 0.2, 0.3 });
            }
        }
        using var r = new global::H5Assist.H5Reader(f);
        Assert.Equal(typeof(CompoundFieldDefinition), r.GetDatasetType("Tables/Rows"));
        // The result maps each field definition, in declaration order, to an array of that
        // column's values.
        var cols = r.ReadCompoundElements("Tables/Rows");
        Assert.Equal(new[] { "Name", "ID", "Value", "Permanent" }, cols.Keys.Select(k => k.Name));
        Assert.Equal(new[] { true, false }, (bool[])cols.Values.Last());
        Assert.Equal(new[] { "first", "second" }, (string[])cols.Values.First());
        var ds = r.ReadCompoundDataset("Tables/Columns");
        Assert.Equal(new[] { 7, 8, 9 }, ds.GetColumn<int>("ID"));
        Assert.Equal(new[] { "a", "bb", "ccc" }, ds.GetColumn<string>("Name"));
        Assert.Equal(0.3, ds.GetColumn<double>("Value")[2]);
        // Asking for the double column as float gives null, not converted values.
        Assert.Null(ds.GetColumn<float>("Value"));
    }

    [Fact]
    public void ExtendibleDatasetsGrowByRowColumnAndElement()
    {
        using var tmp = new TempH5();
        using var w = new global::H5Assist.H5Writer(tmp.File());
        // The dataset starts with no rows: adding 1 row and then 2 rows gives 3 x 3, while the
        // chunk stays at 2 x 3.
        w.Create2dExtendibleDataset<float>("Rows", 2, 3);
        w.AddRow("Rows", new[] { 1f, 2f, 3f });
        w.AddRows("Rows", new float[,] { { 4, 5, 6 }, { 7, 8, 9 } });
        Assert.Equal(new long[] { 3, 3 }, w.GetDatasetDimensions("Rows"));
        float[] row = null; w.ReadRow("Rows", 2, ref row);
        Assert.Equal(new[] { 7f, 8f, 9f }, row);
        Assert.Equal(new long[] { 2, 3 }, w.GetChunkSize("Rows"));

        w.Create2dExtendibleDataset("Cols", typeof(int), 4, 1);
        w.AddColumn("Cols", new[] { 1, 2, 3, 4 });
        // Each inner array is one row, so the two new columns hold 5..8 and 9..12, and column 2
        // reads 9, 10, 11, 12.
        w.AddColumns("Cols", new int[,] { { 5, 9 }, { 6, 10 }, { 7, 11 }, { 8, 12 } });
        int[] col = null; w.ReadColumn("Cols", 2, ref col);
        Assert.Equal(new[] { 9, 10, 11, 12 }, col);
        // Columns come back in the order listed: result column 1 is source column 0, so two[0, 1]
        // is 1.
        int[,] two = null; w.ReadColumns("Cols", new List<int> { 2, 0 }, ref two);
        Assert.Equal(1, two[0, 1]);

        w.Create2dExtendibleDataset("Filled", 1, 4, -9999f);
        // The extent is raised to 2 x 4 without writing any data, so the new cells read as the
        // -9999 fill value.
        using (var d = w.OpenDataset("Filled")) w.SetExtent(d, 2UL, 4UL);
        float[,] filled = null; w.ReadDataset("Filled", ref filled);
        Assert.Equal(-9999f, filled[1, 3]);

        w.Create1dExtendibleDataset<double>("Values", 5);
        w.AddElements("Values", new[] { 1.0, 2.0 });
        // Even with the extra int.MinValue argument, the element is appended after the two already
        // there.
        w.AddElements("Values", new[] { 3.0 }, int.MinValue);
        double[] v = null; w.ReadDataset("Values", ref v);
        Assert.Equal(new[] { 1.0, 2.0, 3.0 }, v);
    }
}
