/*
 * Integration tests of the PipeClient launchers. Each test builds its inputs in a temporary
 * folder, made through TempH5 or as a new temp subdirectory, and launches a server operation. It
 * then checks the returned object, the output file or the server's exit, and deletes the folder in
 * a finally block or by disposal. One test points the client at an empty folder to check the error
 * raised when the server executable is missing.
 */
using CSharpTests.H5Assist;

namespace CSharpTests.PipeClient;

/// <summary>Each test starts the real PipeServer.exe from PipeClient's client and checks what comes back.</summary>
public class PipeServerTests
{
    [Fact]
    public void ReadHDF5ServesRowsUntilDisposed()
    {
        using var tmp = new TempH5();
        using (var w = new global::H5Assist.H5Writer(tmp.File()))
            w.WriteArray("Results/Depth", new float[,] { { 1, 2 }, { 3, 4 }, { 5, 6 } });
        // ReadRows takes a first row and a row count and returns the rows flattened, so (1, 2)
        // gives rows 1 and 2 as 3, 4, 5, 6. The second request goes to the same reader.
        using (var reader = global::PipeClient.ReadHDF5.Launch(tmp.File(), "Results/Depth"))
        {
            Assert.Equal(new float[] { 3, 4, 5, 6 }, reader.ReadRows(1, 2));
            Assert.Equal(new float[] { 1, 2 }, reader.ReadRows(0, 1));
        }
    }

    [Fact]
    public void MissingServerFailsBeforeStartWithItsPath()
    {
        string dir = Directory.CreateTempSubdirectory("noserver").FullName;
        // OverrideServerDirectory is static, so it is reset in the finally block to let later
        // tests find the real server.
        global::PipeClient.Client.OverrideServerDirectory = dir;
        try
        {
            var ex = Assert.Throws<Exception>(() => global::PipeClient.ReadHDF5.Launch("x.h5", "d"));
            Assert.Contains(Path.Combine(dir, "PipeServer.exe"), ex.Message);
        }
        finally
        {
            global::PipeClient.Client.OverrideServerDirectory = null;
            // Nothing is written into the folder, so a non-recursive delete is enough.
            Directory.Delete(dir);
        }
    }

    [Fact]
    public void StreamGeometryReturnsTheGeometryFileItWasAskedFor()
    {
        string dir = Directory.CreateTempSubdirectory("streamgeom").FullName;
        try
        {
            string g = Path.Combine(dir, "g.g01.hdf");
            RasMapperLib.RASGeometry.CreateEmpty(g, "Demo", RasMapperLib.SharedData.EnumUnits.SIUnits);
            var streamed = new RasMapperLib.RASGeometry();
            // The streamer fills the object passed in rather than returning a new one.
            using (var reader = global::PipeClient.GeometryStreamer.Launch())
                reader.ReadGeometry(g, streamed);
            Assert.Equal(g, streamed.SourceFilename);
            Assert.False(streamed.IsResultFile);
            Assert.NotNull(streamed.D2FlowArea);
        }
        finally
        {
            Directory.Delete(dir, true);
        }
    }

    [Fact]
    public void GenerateMeshMeshesThePerimeterAroundTheCellCentres()
    {
        string dir = Directory.CreateTempSubdirectory("genmesh").FullName;
        try
        {
            string g = Path.Combine(dir, "g.g01.hdf");
            RasMapperLib.RASGeometry.CreateEmpty(g, "Demo", RasMapperLib.SharedData.EnumUnits.SIUnits);
            // k / 3 and k % 3 lay out a 3 x 3 grid. X and Y each take 15, 45 and 75, the centres
            // of 30 x 30 cells inside the 90 x 90 perimeter. Each cell's area is therefore 900,
            // the average checked below.
            var cells = Enumerable.Range(0, 9).Select(k => (X: 15.0 + 30 * (k / 3), Y: 15.0 + 30 * (k % 3))).ToArray();
            var outputs = global::PipeClient.GenerateMesh.Launch(Guid.NewGuid().ToString(), new global::PipeClient.MeshInputs
            {
                // g[..^4] drops the ".hdf" extension, so the geometry is named as "g.g01".
                GeomFilename = g[..^4], GeomTitle = "Demo", MeshName = "Area", MeshDate = "01JAN2020 0000",
                ProgXLocation = -1, ProgYLocation = -1, IsSIUnits = true,
                PerimeterX = [0, 90, 90, 0], PerimeterY = [0, 0, 90, 90],
                BreaklinesStartIndex = [], BreaklineX = [], BreaklineY = [],
                CellCount = 9, CellX = cells.Select(c => c.X).ToArray(), CellY = cells.Select(c => c.Y).ToArray(),
            });
            // Status 0 means success; on failure the server's message is shown.
            Assert.True(outputs.Status == 0, outputs.StatusMsg);
            Assert.Equal(9, outputs.CellFacesCount.Length);
            Assert.Equal(900f, outputs.CellAvgSize, 1f);
            // Per face point and per face, the parallel output arrays must have equal lengths.
            Assert.Equal(outputs.FacePointX.Length, outputs.FacePointIsPerim.Length);
            Assert.Equal(outputs.FaceFPA.Length, outputs.FaceIsPerimeter.Length);
        }
        finally
        {
            Directory.Delete(dir, true);
        }
    }

    [Fact]
    public void StreamResultReturnsTheResultFileItWasAskedFor()
    {
        string dir = Directory.CreateTempSubdirectory("streamres").FullName;
        try
        {
            // A plan file that holds only its geometry: every streamed part is read back in order up to it.
            string p = Path.Combine(dir, "p.p01.hdf");
            RasMapperLib.RASGeometry.CreateEmpty(p, "Demo", RasMapperLib.SharedData.EnumUnits.SIUnits);
            var streamed = new RasMapperLib.RASResults();
            using (var reader = global::PipeClient.ResultStreamer.Launch())
                reader.ReadResult(p, streamed);
            // The results' geometry is taken from the plan file itself.
            Assert.Equal(p, streamed.Geometry.SourceFilename);
        }
        finally
        {
            Directory.Delete(dir, true);
        }
    }

    [Fact]
    public void ImportMetRasterDataWritesTheRasterFilesBandsAsRows()
    {
        string dir = CSharpTests.GDALAssist.GdalInputs.NewFolder();
        try
        {
            string tif = Path.Combine(dir, "p.tif"), h5 = Path.Combine(dir, "met.hdf");
            // gdal_create has to be on the path. It writes a 4 x 3 raster with two bands filled
            // with 1 and 2.
            CSharpTests.GDALAssist.GdalInputs.Run("gdal_create", $"-of GTiff -outsize 4 3 -bands 2 -ot Float32 -burn 1 -burn 2 \"{tif}\"");
            // notes.txt is listed as a candidate but never created, and the import still has to
            // report success.
            var outputs = global::PipeClient.ImportMetData.Launch(Guid.NewGuid().ToString(), new global::PipeClient.MetImporterInputs
            {
                OutputFilename = h5, OutputDataset = "Met/Precipitation", Variable = "Precipitation",
                CandidateFiles = [tif, Path.Combine(dir, "notes.txt")], SubDatasetName = "", Title = "Demo",
            });
            Assert.True(outputs.Success, outputs.Summary);
            float[] rows = null;
            // Rows 0 and 1 are the two bands, each of 4 x 3 = 12 cells, so they read as 12 ones
            // followed by 12 twos.
            using (var r = new global::H5Assist.H5Reader(h5))
                r.ReadRows("Met/Precipitation", 0, 2, ref rows);
            Assert.Equal(Enumerable.Repeat(1f, 12).Concat(Enumerable.Repeat(2f, 12)), rows);
        }
        finally
        {
            Directory.Delete(dir, true);
        }
    }
    [Fact]
    public void MapperReadsTheRasmapItIsSentAndEnds()
    {
        string dir = Directory.CreateTempSubdirectory("mapper").FullName;
        try
        {
            string g = Path.Combine(dir, "g.g01.hdf"), rasmap = Path.Combine(dir, "m.rasmap");
            RasMapperLib.RASGeometry.CreateEmpty(g, "Demo", RasMapperLib.SharedData.EnumUnits.SIUnits);
            File.WriteAllText(rasmap, "<RASMapper />");
            // The geometry filename is given without ".hdf", as in the mesh test.
            string xml = $"<RAS><Options><Units>SI Units</Units></Options><Geometries><Geometry Title=\"Demo\" Filename=\"{g[..^4]}\" Current=\"True\" /></Geometries></RAS>";
            global::PipeClient.StartRasMapper.Launch(Guid.NewGuid().ToString(), rasmap, xml, out int procID);
            using var server = System.Diagnostics.Process.GetProcessById(procID);
            // Nothing comes back over the pipe: the server has read both strings and loaded the map once it ends.
            Assert.True(server.WaitForExit(60000));
        }
        finally
        {
            Directory.Delete(dir, true);
        }
    }
}
