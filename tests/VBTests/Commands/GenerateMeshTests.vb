' Creates a geometry, writes a 40 m square perimeter shapefile, and runs GenerateMesh with 10 m
' cells. It checks the 2D area's name, cell count and cell areas. A second run with a cell size of
' zero must be rejected with a message.
Imports System.Text
Imports RasMapperLib
Imports RasMapperLib.Scripting
Imports Utility.Progress
Imports Xunit

Namespace Commands

    ''' <summary>
    ''' GenerateMesh run from the command line the way RasProcess hands it to Command.ParseExecute.
    ''' </summary>
    Public Class GenerateMeshTests

        <Fact>
        Public Sub MeshesASquarePerimeterIntoTheGeometryAndRejectsAZeroCellSize()
            Dim dir = IO.Directory.CreateTempSubdirectory("vbgm").FullName
            Try
                Dim g = IO.Path.Combine(dir, "g.g01.hdf")
                Dim shp = IO.Path.Combine(dir, "perimeter.shp")
                Dim sb As New StringBuilder
                Command.ParseExecute({"CreateGeometry", "GeometryFilename=" & g, "Title=Demo", "UnitSystem=si"}, ProgressReporter.BuildString(sb))
                Dim lyr As New PolygonFeatureLayer("perimeter")
                lyr.AddFeature(New Polygon(New PointMs({New PointM(0, 0), New PointM(40, 0), New PointM(40, 40), New PointM(0, 40), New PointM(0, 0)})))
                ' WriteShapefile returns whether it wrote the file, and the mesh step below
                ' depends on that file.
                Assert.True(ShapefileStorage.WriteShapefile(lyr, shp))

                Command.ParseExecute({"GenerateMesh", "PerimeterFilename=" & shp, "GeometryFilename=" & g, "CellSize=10", "Name=Area1"}, ProgressReporter.BuildString(sb))
                Assert.Equal("Area1", New RASGeometry(g).D2FlowArea.GetFeatureName(0))
                Dim m As New MeshFV2D(g, "Area1")
                ' 40 m / 10 m gives 4 cells per side, so 4 × 4 = 16 real cells. Virtual cells are
                ' not counted here.
                Assert.Equal(16, m.NonVirtualCellCount)
                ' Only the first 16 areas belong to real cells, and each is 10 × 10 = 100 m².
                Assert.All(m.ComputeAllCellAreas().Take(16), Sub(a) Assert.Equal(100, a, 0.01))

                sb.Clear()
                ' The new name Area2 avoids a clash with Area1, so the cell size alone causes the
                ' rejection.
                Command.ParseExecute({"GenerateMesh", "PerimeterFilename=" & shp, "GeometryFilename=" & g, "CellSize=0", "Name=Area2"}, ProgressReporter.BuildString(sb))
                Assert.Contains("Inappropriate Cell Size", sb.ToString())
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

    End Class

End Namespace
