' Calls the host entry points in a fixed order: loads the project with a host XML, queries spatial
' reference and terrains from the shared document, writes two geometry copies, reads through three
' pipe streamers, meshes the first 2D flow area again into the copy, and imports the raster
' arguments. SharedData is read only after LoadRasMap, and the mesh step uses the geometry that
' GeometryStreamer filled.
Imports RasMapperLib

''' <summary>
''' Does the host application's part: calls the RasMapperCom entry points on the files given
''' on the command line and prints what they return.
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        ' The first three arguments are required; any further ones are either one "-Plan=" option
        ' or raster files, in any order.
        If args.Length < 3 Then
            Console.WriteLine("usage: HostExample <project.rasmap> <geometry.hdf> <output folder> [-Plan=<plan.hdf>] [raster files...]")
            Return 1
        End If
        ' Only the project and geometry paths are made absolute; the output folder is used as
        ' given.
        Dim rasmap = IO.Path.GetFullPath(args(0)), geometry = IO.Path.GetFullPath(args(1)), outFolder = args(2)

        ' The host's XML names the geometry (Filename without ".hdf") and marks it current.
        Dim hostXml = $"<RAS><Options><Units>SI Units</Units></Options><Geometries><Geometry Filename=""{geometry.Substring(0, geometry.Length - 4)}"" Title=""Geometry"" Current=""True"" /></Geometries></RAS>"
        RasMapperCom.LoadRasMap(rasmap, hostXml)
        ' SelectedNode may be Nothing, so the selected name can print empty.
        Console.WriteLine($"LoadRasMap: units {SharedData.Units}, geometries {SharedData.RasMapper.GeometriesGroup.Nodes.Count}, selected {SharedData.RasMapper.tvw.SelectedNode?.Name}")

        Dim doc = SharedData.RasMapDoc
        Console.WriteLine($"GetSRSFromRasmapDoc: {RasMapperCom.GetSRSFromRasmapDoc(doc, rasmap)}")
        Console.WriteLine($"TerrainFilesAvailable: {String.Join(", ", RasMapperCom.TerrainFilesAvailable())}")
        ' With no loaded document the terrain loop is skipped; a layer without a Name attribute
        ' passes Nothing as the name.
        If doc IsNot Nothing Then
            For Each layer As Xml.XmlNode In doc.SelectNodes("RASMapper/Terrains/Layer")
                Dim name = layer.Attributes("Name")?.Value
                Console.WriteLine($"GetTerrainFromXML({name}): {RasMapperCom.GetTerrainFromXML(doc, name)?.Name}")
            Next
        End If

        ' CreateDirectory does nothing when the folder already exists, so reruns overwrite the
        ' copies.
        IO.Directory.CreateDirectory(outFolder)
        Dim copy = IO.Path.Combine(outFolder, "geometry-copy.hdf"), h5Only = IO.Path.Combine(outFolder, "geometry-h5only.hdf")
        Console.WriteLine($"H5_CopyGeometryGroup -> {copy}: {RasMapperCom.H5_CopyGeometryGroup(geometry, copy)}")
        Console.WriteLine($"H5_CopyGeometryH5OnlyData -> {h5Only}: {RasMapperCom.H5_CopyGeometryH5OnlyData(geometry, h5Only)}")

        ' The pipe client, as the host starts it: PipeServer.exe beside PipeClient.dll serves each reader.
        Using reader = PipeClient.ReadHDF5.Launch(geometry, "Geometry/2D Flow Areas/Polygon Points")
            Console.WriteLine($"ReadHDF5(Polygon Points, rows 0-2): {String.Join(", ", reader.ReadRows(0, 3))}")
        End Using
        ' areas formats each 2D flow area as name with its non-virtual cell and face counts, and
        ' serves both the streamed geometry and a plan result's geometry.
        Dim geo As New RASGeometry(), areas = Function(g As RASGeometry) String.Join(", ", Enumerable.Range(0, g.D2FlowArea.FeatureCount()).Select(Function(i) $"{g.D2FlowArea.GetFeatureName(i)} ({g.D2FlowArea.Mesh(i).NonVirtualCellCount} cells, {g.D2FlowArea.Mesh(i).FaceCount} faces)"))
        Using reader = PipeClient.GeometryStreamer.Launch()
            reader.ReadGeometry(geometry, geo)
        End Using
        Console.WriteLine($"GeometryStreamer: 2D flow areas {areas(geo)}")
        ' Only the first "-Plan=" argument counts, and Substring(6) drops its prefix, e.g.
        ' "-Plan=p01.hdf" gives "p01.hdf".
        Dim plan = args.Skip(3).FirstOrDefault(Function(a) a.StartsWith("-Plan="))?.Substring(6)
        If plan IsNot Nothing Then
            Dim result As New RASResults()
            Using reader = PipeClient.ResultStreamer.Launch()
                reader.ReadResult(IO.Path.GetFullPath(plan), result)
            End Using
            ' A result with no geometry is reported as nothing read; missing profile names print
            ' as an empty list.
            Console.WriteLine(If(result.Geometry Is Nothing, $"ResultStreamer: no result read from {plan}",
                $"ResultStreamer: 2D flow areas {areas(result.Geometry)}, profiles [{String.Join(", ", If(result.ProfileNames, {}))}]"))
        End If

        ' Get2DFlowArea meshes the perimeter and cell centres of the first 2D flow area again and stores the mesh in the copy.
        Dim mesh = geo.D2FlowArea.Mesh(0), perim = mesh.Perimeter.Points(), cells = Enumerable.Range(0, mesh.NonVirtualCellCount).Select(Function(i) mesh.Cell(i).Point).ToArray()
        ' cellFaces, facePoints, faces, status and message receive Get2DFlowArea's outputs and are
        ' printed afterwards.
        Dim cellFaces As Integer() = Nothing, facePoints, faces, status As Integer, message As String = Nothing
        ' The target is the copy's path without ".hdf", the units flag is True only for SI units,
        ' and perimeter and cell centres go as separate X and Y arrays.
        RasMapperCom.Get2DFlowArea(-1, -1, copy.Substring(0, copy.Length - 4), "Geometry", geo.D2FlowArea.GetFeatureName(0), Now.ToString("ddMMMyyyy HH:mm:ss"), SharedData.Units = SharedData.EnumUnits.SIUnits,
            perim.Count, perim.Select(Function(p) p.X).ToArray(), perim.Select(Function(p) p.Y).ToArray(), {}, {}, {}, cells.Length, cells.Select(Function(p) p.X).ToArray(), cells.Select(Function(p) p.Y).ToArray(),
            cellFaces, Nothing, Nothing, facePoints, Nothing, Nothing, Nothing, faces, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, status, Nothing, Nothing, message)
        ' cellFaces?.Length prints empty when no cell array came back.
        Console.WriteLine($"Get2DFlowArea({geo.D2FlowArea.GetFeatureName(0)}): status {status} ""{message}"", {cellFaces?.Length} cells, {faces} faces, {facePoints} face points")

        ' Every argument after the third that is not the plan option is taken as a raster file.
        Dim rasters = args.Skip(3).Where(Function(a) Not a.StartsWith("-Plan=")).ToArray(), fileCount As Integer, files As String() = Nothing, subCount As Integer, subs As String() = Nothing
        Call New RasMapperCom().ImportRasterFilesAndSubDataSets(rasters, fileCount, files, False, subCount, subs, Utility.Progress.ProgressReporter.None())
        Console.WriteLine($"ImportRasterFilesAndSubDataSets: {fileCount} file(s) [{String.Join(", ", files)}], {subCount} sub-dataset(s) [{String.Join(", ", subs)}]")
        Return 0
    End Function

End Module
