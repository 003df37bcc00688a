Imports System.Text
Imports RasMapperLib
Imports RasMapperLib.Scripting
Imports TiffAssist
Imports Utility.Progress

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
            Dim sb As New StringBuilder
            Dim lyr As New PolygonFeatureLayer("perimeter")
            lyr.AddFeature(New Polygon(New PointMs({New PointM(0, 0), New PointM(40, 0), New PointM(40, 40), New PointM(0, 40), New PointM(0, 0)})))
            ShapefileStorage.WriteShapefile(lyr, shp)
            Using w As New FloatTiffWriter(tif, 50, 50, True, New TiffMetadata(Of Single)(-9999.0F, Geospatial.Rasters.RoundTo.NoRounding))
                w.SetGeoLocation(-5, 45, 1)
                w.WriteTile(0, Enumerable.Range(0, 256 * 256).Select(Function(i) CSng(If(i Mod 256 < 50, 100 + 0.1 * (i Mod 256 - 4.5), -9999))).ToArray())
            End Using
            FloatTiffWriter.ComputeSetHistogram(tif, 64, Nothing, Nothing)
            Geospatial.Terrain.Terrain.GenerateTerrain(terrain, {tif})
            Command.ParseExecute({"CreateGeometry", "GeometryFilename=" & g, "Title=Demo", "UnitSystem=si"}, ProgressReporter.BuildString(sb))
            Command.ParseExecute({"GenerateMesh", "PerimeterFilename=" & shp, "GeometryFilename=" & g, "CellSize=10", "Name=Area1"}, ProgressReporter.BuildString(sb))
            Command.ParseExecute({"SetGeometryAssociation", "GeometryFilename=" & g, "TerrainFilename=" & terrain}, ProgressReporter.BuildString(sb))
            Return g
        End Function

    End Module

End Namespace
