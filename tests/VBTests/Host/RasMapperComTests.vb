Imports System.Text
Imports RasMapperLib
Imports RasMapperLib.Scripting
Imports Utility.Progress
Imports Xunit

Namespace Host

    ''' <summary>
    ''' The entry points a host application calls, each through RasMapperCom on files the test makes.
    ''' </summary>
    Public Class RasMapperComTests

        ''' <summary>
        ''' Each call makes a new folder under the system temp path, named with a GUID in "N" format
        ''' (32 hex digits, no hyphens), so no two tests share files; each test deletes its folder,
        ''' contents included, in its Finally block.
        ''' </summary>
        Private Shared Function NewDir() As String
            Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), $"host_{Guid.NewGuid():N}")
            IO.Directory.CreateDirectory(dir)
            Return dir
        End Function

        ''' <summary>
        ''' Builds a geometry file "g.g01.hdf" through the scripting command, titled "Demo" and in
        ''' SI units; the asserts below expect those two values, so they must change together.
        ''' </summary>
        Private Shared Function MakeGeometry(dir As String) As String
            Dim g = IO.Path.Combine(dir, "g.g01.hdf")
            ' The progress text goes into a StringBuilder that nothing reads afterwards.
            Command.ParseExecute({"CreateGeometry", "GeometryFilename=" & g, "Title=Demo", "UnitSystem=si"}, ProgressReporter.BuildString(New StringBuilder))
            Return g
        End Function

        <Fact>
        Public Sub CopyGeometryGroupCopiesRootAndGeometry()
            Dim dir = NewDir()
            Try
                Dim src = MakeGeometry(dir)
                ' The destination's subfolder "b" is made before the copy, so the copy writes into
                ' a folder that already exists.
                IO.Directory.CreateDirectory(IO.Path.Combine(dir, "b"))
                Dim dst = IO.Path.Combine(dir, "b", "copy.g02.hdf")
                Assert.True(RasMapperCom.H5_CopyGeometryGroup(src, dst))
                Using hr As New H5Assist.VB.H5Reader(dst)
                    ' "SI Units" on the root comes from UnitSystem=si in MakeGeometry, and the
                    ' Geometry title comes from Title=Demo; both must reach the copy.
                    Assert.Equal("SI Units", hr.ReadAttributeScalar(Of String)("/", "Units System"))
                    Assert.Equal("Demo", hr.ReadAttributeScalar(Of String)("Geometry", "Title"))
                End Using
                ' A source path that does not exist gives False rather than an exception.
                Assert.False(RasMapperCom.H5_CopyGeometryGroup(IO.Path.Combine(dir, "missing.hdf"), dst))
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub CopyGeometryH5OnlyDataCopiesGeometryAttributes()
            Dim dir = NewDir()
            Try
                Dim src = MakeGeometry(dir)
                Dim dst = IO.Path.Combine(dir, "copy.g02.hdf")
                ' Only the Geometry group's Title is checked here; the root Units System attribute
                ' is not checked for this copy.
                Assert.True(RasMapperCom.H5_CopyGeometryH5OnlyData(src, dst))
                Using hr As New H5Assist.VB.H5Reader(dst)
                    Assert.Equal("Demo", hr.ReadAttributeScalar(Of String)("Geometry", "Title"))
                End Using
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub RasmapQueriesReadTerrainsAndProjection()
            Dim dir = NewDir()
            Try
                Dim rasmap = IO.Path.Combine(dir, "p.rasmap")
                ' Two terrain layers: T1 with a relative path, and "Empty" with an empty Filename,
                ' which later gives no file.
                IO.File.WriteAllText(rasmap,
                    "<RASMapper><RASProjectionFilename Filename=""proj.prj"" />" &
                    "<Terrains><Layer Name=""T1"" Type=""TerrainLayer"" Filename=""./Terrain/T1.hdf"" /><Layer Name=""Empty"" Type=""TerrainLayer"" Filename="""" /></Terrains></RASMapper>")
                Dim doc As New Xml.XmlDocument
                doc.Load(rasmap)
                ' The projection's relative file name is resolved against the rasmap's folder, so
                ' "proj.prj" becomes dir\proj.prj.
                Assert.Equal(IO.Path.Combine(dir, "proj.prj"), RasMapperCom.GetSRSFromRasmapDoc(doc, rasmap))
                ' A document with no projection element gives an empty string, not Nothing.
                Assert.Equal("", RasMapperCom.GetSRSFromRasmapDoc(New Xml.XmlDocument, rasmap))

                ' Layers are found by their Name attribute; an unknown name gives Nothing.
                Dim t = RasMapperCom.GetTerrainFromXML(doc, "T1")
                Assert.Equal("T1", t.Name)
                Assert.Null(RasMapperCom.GetTerrainFromXML(doc, "None"))

                ' TerrainFilesAvailable reads the shared rasmap document rather than taking one as
                ' an argument, so RefreshXMLDoc has to run first.
                SharedData.RefreshXMLDoc(rasmap)
                ' The path "./Terrain/T1.hdf" resolves to dir\Terrain\T1.hdf and is listed even
                ' though the test never writes that file; the layer with the empty Filename is
                ' left out.
                Assert.Equal({IO.Path.Combine(dir, "Terrain", "T1.hdf")}, RasMapperCom.TerrainFilesAvailable())
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub ImportRasterKeepsFilesWithBands()
            Dim dir = NewDir()
            Try
                Dim tif = IO.Path.Combine(dir, "t.tif")
                ' Needs the GDAL command-line tool gdal_create on the PATH; it writes a 4 x 4
                ' single-band Float32 GeoTIFF with every pixel set to 1.
                Using p = Diagnostics.Process.Start("gdal_create", $"-of GTiff -outsize 4 4 -bands 1 -ot Float32 -burn 1 ""{tif}""")
                    ' The import must not start until the tool has finished writing the file.
                    p.WaitForExit()
                End Using
                Dim bad = IO.Path.Combine(dir, "bad.tif")
                IO.File.WriteAllText(bad, "not a raster")
                ' These variables are outputs the import fills through ByRef arguments.
                Dim count As Integer, names As String() = Nothing, subCount As Integer, subs As String() = Nothing, baseExist As Boolean = False
                ' Call is needed because a method on a New expression can't stand alone as a
                ' statement in VB. The bad file is dropped without an exception, so only the real
                ' GeoTIFF is counted.
                Call New RasMapperCom().ImportRasterFilesAndSubDataSets({tif, bad}, count, names, baseExist, subCount, subs, ProgressReporter.None())
                Assert.True(baseExist)
                Assert.Equal({tif}, names)
                Assert.Equal(1, count)
                ' A plain GeoTIFF has no subdatasets.
                Assert.Equal(0, subCount)
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub LoadRasMapGoesOnPastTextItCannotParse()
            Dim dir = NewDir()
            Try
                Dim rasmap = IO.Path.Combine(dir, "bad.rasmap")
                IO.File.WriteAllText(rasmap, "<RASMapper><Unclosed>")
                ' Neither the rasmap file nor the options text (its tags are left open) can be
                ' parsed. The load still returns normally.
                RasMapperCom.LoadRasMap(rasmap, "<RAS><Options><Units>SI Units</Units>")
                ' SharedData is shared state for the whole test process, so these asserts also
                ' show that nothing from a parse is kept: units stay US customary despite the SI
                ' Units in the options.
                Assert.Equal(SharedData.EnumUnits.USCustomary, SharedData.Units)
                Assert.Empty(SharedData.PlanStructures)
                Assert.Null(SharedData.RasMapDoc)
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub LoadRasMapLoadsTheCurrentGeometry()
            Dim dir = NewDir()
            Try
                Dim g = MakeGeometry(dir)
                Dim rasmap = IO.Path.Combine(dir, "good.rasmap")
                ' This rasmap file names no geometries; the geometry to load comes only from the
                ' options XML below.
                IO.File.WriteAllText(rasmap, "<RASMapper><Units>SI Units</Units></RASMapper>")
                ' Strips ".hdf", so the Filename attribute is "...g.g01", while the loaded
                ' geometry's SourceFilename is the full .hdf path g.
                Dim geom = g.Substring(0, g.Length - 4)
                RasMapperCom.LoadRasMap(rasmap, "<RAS><Options><Units>SI Units</Units></Options>" &
                    $"<Geometries><Geometry Filename=""{geom}"" Title=""Demo"" Current=""True"" /></Geometries></RAS>")
                Assert.Equal(SharedData.EnumUnits.SIUnits, SharedData.Units)
                Assert.Equal(rasmap, SharedData.RasMapFilename)
                Assert.NotNull(SharedData.RasMapDoc)
                ' Single fails unless exactly one geometry node has this source file.
                Dim loaded = SharedData.RasMapper.GeometriesGroup.Nodes.OfType(Of RASGeometry).Single(Function(x) x.SourceFilename = g)
                ' Current="True" in the options makes this geometry the selected tree node.
                Assert.Same(loaded, SharedData.RasMapper.tvw.SelectedNode)
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub LoadRasMapKeepsTheViewsForTheNextSave()
            Dim dir = NewDir()
            Try
                Dim rasmap = IO.Path.Combine(dir, "views.rasmap")
                IO.File.WriteAllText(rasmap, "<RASMapper><CurrentView MinX=""1"" MaxX=""2"" MinY=""3"" MaxY=""4"" />" &
                    "<NamedViews><NamedView Name=""Bridge"" MinX=""10"" MaxX=""20"" MinY=""30"" MaxY=""40"" /></NamedViews></RASMapper>")
                ' The rasmap file holds only the two view elements, with no units, geometries or
                ' layers.
                RasMapperCom.LoadRasMap(rasmap, "<RAS><Options><Units>SI Units</Units></Options></RAS>")
                ' GetRasMapFileDoc builds the document a save would write, so these checks show
                ' the views loaded earlier are carried through to it.
                Dim saved = SharedData.RasMapper.GetRasMapFileDoc()
                Dim view = CType(saved.SelectSingleNode("RASMapper/NamedViews/NamedView"), Xml.XmlElement)
                ' The attributes are compared in order, and as the same strings that were written.
                Assert.Equal({"Bridge", "10", "20", "30", "40"}, {"Name", "MinX", "MaxX", "MinY", "MaxY"}.Select(Function(a) view.GetAttribute(a)).ToArray())
                Dim current = CType(saved.SelectSingleNode("RASMapper/CurrentView"), Xml.XmlElement)
                Assert.Equal({"1", "2", "3", "4"}, {"MinX", "MaxX", "MinY", "MaxY"}.Select(Function(a) current.GetAttribute(a)).ToArray())
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub Get2DFlowAreaMeshesAndStoresTheMesh()
            Dim dir = NewDir()
            Try
                Dim g = MakeGeometry(dir)
                Dim geom = g.Substring(0, g.Length - 4)
                ' Nine cell centres on a 3 x 3 grid at 15, 45 and 75, one for each 30 x 30 block
                ' of the 90 x 90 perimeter given below, so each cell's area is 900.
                Dim cx As New List(Of Double), cy As New List(Of Double)
                For i = 0 To 2
                    For j = 0 To 2
                        cx.Add(15 + 30 * i) : cy.Add(15 + 30 * j)
                    Next
                Next
                Dim facePointsX As New List(Of Double())
                ' The second pass moves every centre 5 to the right (x = 20, 50, 80) but keeps the
                ' same flow area name and date.
                For pass = 1 To 2
                    Dim si = True, status As Integer, message As String = Nothing
                    ' The three arrays after the perimeter are passed empty.
                    Dim bsi As Integer() = {}, bx As Double() = {}, by As Double() = {}
                    Dim cfc As Integer() = Nothing, cfs As Integer() = Nothing, cf As Integer() = Nothing, fpc As Integer, fpx As Double() = Nothing, fpy As Double() = Nothing, fpp As Boolean() = Nothing
                    Dim fc As Integer, fa As Integer() = Nothing, fb As Integer() = Nothing, ca As Integer() = Nothing, cb As Integer() = Nothing, fp As Boolean() = Nothing
                    Dim fis As Integer() = Nothing, fic As Integer() = Nothing, fix As Double() = Nothing, fiy As Double() = Nothing
                    Dim cmi As Integer, cmax As Single, cmin As Single, cavg As Single, badCount As Integer, bad As Integer() = Nothing
                    ' Outputs come back through ByRef arguments: the perimeter is 4 points (0,0),
                    ' (90,0), (90,90), (0,90), followed by the 9 cell centres.
                    RasMapperCom.Get2DFlowArea(-1, -1, geom, "Demo", "Area", "01JAN2020 0000", si, 4, {0, 90, 90, 0}, {0, 0, 90, 90}, bsi, bx, by,
                        9, cx.Select(Function(x) x + 5 * (pass - 1)).ToArray(), cy.ToArray(), cfc, cfs, cf, fpc, fpx, fpy, fpp, fc, fa, fb, ca, cb, fp, fis, fic, fix, fiy,
                        cmi, cmax, cmin, cavg, status, badCount, bad, message)
                    ' The message from the call is shown as the failure text if status is not
                    ' ErrorCodeNone.
                    Assert.True(status = ErrorCodes.ErrorCodeNone, message)
                    Assert.Equal(9, cfc.Length)
                    ' The average cell area is 900 within 1 on both passes.
                    Assert.Equal(900.0F, cavg, 1.0F)
                    facePointsX.Add(fpx)
                Next
                ' The second call, with moved cell centres and the same date, reuses the mesh stored by the first.
                Assert.Equal(facePointsX(0), facePointsX(1))
                ' The mesh is written into the geometry file under the group name that
                ' MeshFV2D.MakeMeshGroupName gives for "Area".
                Using hr As New H5Assist.VB.H5Reader(g)
                    Assert.True(hr.ExistsAsGroup(MeshFV2D.MakeMeshGroupName("Area")))
                End Using
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

    End Class

End Namespace
