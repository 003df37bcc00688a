Imports RasMapperLib
Imports RasMapperLib.Scripting
Imports TiffAssist

Namespace Commands

    ''' <summary>
    ''' Inputs the command tests make with the project's own writers: a geometry with a meshed 2D flow area on a terrain,
    ''' a .rasmap naming them, and a small plan file.
    ''' </summary>
    Friend Module CommandInputs

        ''' <summary>A 40 m square 2D area "Area1" of 10 m cells in g.g01.hdf, on a terrain sloping 0.1 m/m in x from 100 m.</summary>
        Function MakeGeometry(dir As String) As String
            Dim g = IO.Path.Combine(dir, "g.g01.hdf"), shp = IO.Path.Combine(dir, "perimeter.shp")
            Dim tif = IO.Path.Combine(dir, "dem.tif"), terrain = IO.Path.Combine(dir, "Terrain.hdf")
            ' As in RasProcess, no map window is open (a test before may have left one).
            SharedData.RasMapper = Nothing
            Dim lyr As New PolygonFeatureLayer("perimeter")
            lyr.AddFeature(New Polygon(New PointMs({New PointM(0, 0), New PointM(40, 0), New PointM(40, 40), New PointM(0, 40), New PointM(0, 0)})))
            ShapefileStorage.WriteShapefile(lyr, shp)
            Using w As New FloatTiffWriter(tif, 50, 50, True, New TiffMetadata(Of Single)(-9999.0F, Geospatial.Rasters.RoundTo.NoRounding))
                w.SetGeoLocation(-5, 45, 1)
                w.WriteTile(0, Enumerable.Range(0, 256 * 256).Select(Function(i) CSng(If(i Mod 256 < 50, 100 + 0.1 * (i Mod 256 - 4.5), -9999))).ToArray())
            End Using
            FloatTiffWriter.ComputeSetHistogram(tif, 64, Nothing, Nothing)
            Geospatial.Terrain.Terrain.GenerateTerrain(terrain, {tif})
            Command.ParseExecute({"CreateGeometry", "GeometryFilename=" & g, "Title=Demo", "UnitSystem=si"})
            Command.ParseExecute({"GenerateMesh", "PerimeterFilename=" & shp, "GeometryFilename=" & g, "CellSize=10", "Name=Area1"})
            Command.ParseExecute({"SetGeometryAssociation", "GeometryFilename=" & g, "TerrainFilename=" & terrain})
            Return g
        End Function

        ''' <summary>
        ''' The plan g.p01.hdf: the geometry with three hourly outputs on Area1's 16 cells, the water surface 100.5, 101.5
        ''' and 102.5 m, flowing east at 1 m/s; the maximum is the last output.
        ''' </summary>
        Function MakePlan(dir As String, g As String) As String
            Const ts = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series"
            Const sm = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/2D Flow Areas/Area1"
            Dim p = IO.Path.Combine(dir, "g.p01.hdf")
            IO.File.Copy(g, p)
            Using hw As New H5Assist.VB.H5Writer(p)
                hw.WriteAttribute(Of String)("/", "File Type", "GARNEMEX-RAS Results")
                hw.CreateGroup("Plan Data/Plan Information")
                hw.WriteAttribute(Of String)("Plan Data/Plan Information", "Plan ShortID", "p01")
                hw.WriteAttribute(Of String)("Plan Data/Plan Information", "Simulation Start Time", "01JAN2020 00:00:00")
                hw.CreateGroup("Results/Unsteady/Summary")
                hw.WriteAttribute(Of String)("Results/Unsteady/Summary", "Solution", "Unsteady Finished Successfully")
                hw.CreateGroup(ts & "/2D Flow Areas/Area1")
                hw.WriteArray(ts & "/Time Date Stamp", {"01JAN2020 00:00:00", "01JAN2020 01:00:00", "01JAN2020 02:00:00"})
                hw.WriteArray(ts & "/Time", {0.0, 1 / 24.0, 2 / 24.0})
                Dim ws(2, 31) As Single, vel(2, 39) As Single, wsMax(1, 31) As Single, velMax(1, 39) As Single, normals As Single(,) = Nothing
                hw.ReadDataset("Geometry/2D Flow Areas/Area1/Faces NormalUnitVector and Length", normals)
                For c = 0 To 31
                    wsMax(0, c) = 102.5F : wsMax(1, c) = 2 / 24.0F
                    For t = 0 To 2 : ws(t, c) = 100.5F + t : Next
                Next
                For f = 0 To 39
                    velMax(0, f) = normals(f, 0) : velMax(1, f) = 2 / 24.0F
                    For t = 0 To 2 : vel(t, f) = normals(f, 0) : Next
                Next
                hw.WriteArray(ts & "/2D Flow Areas/Area1/Water Surface", ws)
                hw.WriteArray(ts & "/2D Flow Areas/Area1/Face Velocity", vel)
                hw.CreateGroup(sm)
                hw.WriteArray(sm & "/Maximum Water Surface", wsMax)
                hw.WriteArray(sm & "/Maximum Face Velocity", velMax)
            End Using
            Return p
        End Function

        ''' <summary>
        ''' g.rasmap beside the plan, in UTM zone 15 (proj.prj), naming the geometry, the terrain and the plan with
        ''' stored depth and velocity maps of the last output.
        ''' </summary>
        Function MakeRasMap(dir As String) As String
            Dim rasmap = IO.Path.Combine(dir, "g.rasmap")
            Call New Geospatial.GDALAssist.EPSGProjection(32615).ExportEsri(IO.Path.Combine(dir, "proj.prj"))
            IO.File.WriteAllText(rasmap,
                "<RASMapper><RASProjectionFilename Filename="".\proj.prj"" />" &
                "<Geometries><Layer Name=""g"" Type=""RASGeometry"" Filename="".\g.g01.hdf"" /></Geometries>" &
                "<Results><Layer Name=""p01"" Type=""RASResults"" Filename="".\g.p01.hdf"">" &
                String.Concat({"depth", "velocity"}.Select(Function(m) $"<Layer Name=""{m}"" Type=""RASResultsMap""><MapParameters MapType=""{m}"" OutputMode=""Stored Current Terrain"" ProfileIndex=""2"" ProfileName=""01JAN2020 02:00:00"" /></Layer>")) &
                "</Layer></Results><Terrains><Layer Name=""Terrain"" Type=""TerrainLayer"" Filename="".\Terrain.hdf"" /></Terrains></RASMapper>")
            Return rasmap
        End Function

        ''' <summary>The value of a single-tile float GeoTIFF at the cell holding (x, y).</summary>
        Function TiffValue(tif As String, x As Double, y As Double) As Single
            Using r As New FloatTiffReader(tif)
                Dim tile As Single() = Nothing
                r.GetTile(0, 0, tile)
                Dim minX, maxY, cell As Double
                r.TryGetGeoLocation(0, minX, maxY, cell)
                Return tile(CInt(Math.Floor((maxY - y) / cell)) * r.GetTileWidth(0) + CInt(Math.Floor((x - minX) / cell)))
            End Using
        End Function

    End Module

End Namespace
