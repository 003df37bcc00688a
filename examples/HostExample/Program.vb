Imports RasMapperLib

''' <summary>
''' Does the host application's part: calls the RasMapperCom entry points on the files given
''' on the command line and prints what they return.
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.WriteLine("usage: HostExample <project.rasmap> <geometry.hdf> <output folder> [raster files...]")
            Return 1
        End If
        Dim rasmap = IO.Path.GetFullPath(args(0)), geometry = IO.Path.GetFullPath(args(1)), outFolder = args(2)

        ' The host's XML names the geometry (Filename without ".hdf") and marks it current.
        Dim hostXml = $"<RAS><Options><Units>SI Units</Units></Options><Geometries><Geometry Filename=""{geometry.Substring(0, geometry.Length - 4)}"" Title=""Geometry"" Current=""True"" /></Geometries></RAS>"
        RasMapperCom.LoadRasMap(rasmap, hostXml)
        Console.WriteLine($"LoadRasMap: units {SharedData.Units}, geometries {SharedData.RasMapper.GeometriesGroup.Nodes.Count}, selected {SharedData.RasMapper.tvw.SelectedNode?.Name}")

        Dim doc = SharedData.RasMapDoc
        Console.WriteLine($"GetSRSFromRasmapDoc: {RasMapperCom.GetSRSFromRasmapDoc(doc, rasmap)}")
        Console.WriteLine($"TerrainFilesAvailable: {String.Join(", ", RasMapperCom.TerrainFilesAvailable())}")
        If doc IsNot Nothing Then
            For Each layer As Xml.XmlNode In doc.SelectNodes("RASMapper/Terrains/Layer")
                Dim name = layer.Attributes("Name")?.Value
                Console.WriteLine($"GetTerrainFromXML({name}): {RasMapperCom.GetTerrainFromXML(doc, name)?.Name}")
            Next
        End If

        IO.Directory.CreateDirectory(outFolder)
        Dim copy = IO.Path.Combine(outFolder, "geometry-copy.hdf"), h5Only = IO.Path.Combine(outFolder, "geometry-h5only.hdf")
        Console.WriteLine($"H5_CopyGeometryGroup -> {copy}: {RasMapperCom.H5_CopyGeometryGroup(geometry, copy)}")
        Console.WriteLine($"H5_CopyGeometryH5OnlyData -> {h5Only}: {RasMapperCom.H5_CopyGeometryH5OnlyData(geometry, h5Only)}")

        Dim rasters = args.Skip(3).ToArray(), fileCount As Integer, files As String() = Nothing, subCount As Integer, subs As String() = Nothing
        Call New RasMapperCom().ImportRasterFilesAndSubDataSets(rasters, fileCount, files, False, subCount, subs, Utility.Progress.ProgressReporter.None())
        Console.WriteLine($"ImportRasterFilesAndSubDataSets: {fileCount} file(s) [{String.Join(", ", files)}], {subCount} sub-dataset(s) [{String.Join(", ", subs)}]")
        Return 0
    End Function

End Module
