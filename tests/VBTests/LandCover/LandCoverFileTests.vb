Imports RasMapperLib
Imports Xunit

Namespace LandCover

    Public Class LandCoverFileTests

        ''' <summary>
        ''' A 10 x 10 square from x0 to x1 and y 0 to 10, closed by repeating its first point.
        ''' </summary>
        Private Shared Function Box(x0 As Double, x1 As Double) As Polygon
            Return New Polygon(New PointMs({New PointM(x0, 0), New PointM(x1, 0), New PointM(x1, 10), New PointM(x0, 10), New PointM(x0, 0)}))
        End Function

        <Fact>
        Public Sub PolygonShapefileGivesTheClassesInTheRestrictedArea()
            ' Each run gets a fresh temp folder whose name starts "vblc", and the Finally block
            ' deletes it.
            Dim dir = IO.Directory.CreateTempSubdirectory("vblc").FullName
            Try
                Dim shp = IO.Path.Combine(dir, "landuse.shp")
                Dim lyr As New PolygonFeatureLayer("landuse")
                lyr.AddAttributeColumn("LandUse", GetType(String))
                ' AddFeature returns the new feature's row, which is indexed by column name to set
                ' its LandUse value. The Water box at x 100 to 110 is far from the Forest box.
                lyr.AddFeature(Box(0, 10))("LandUse") = "Forest"
                lyr.AddFeature(Box(100, 110))("LandUse") = "Water"
                ' The shapefile must be written before LandCoverFile reads it back.
                Assert.True(ShapefileStorage.WriteShapefile(lyr, shp))

                ' Only the first polygon overlaps the restricting extent.
                Dim lcf As New LandCoverFile(shp, New Extent(20, -5, 20, -5), Nothing)
                ' ErrMsg is shown as the failure text if the load fails.
                Assert.True(lcf.Success, lcf.ErrMsg)
                Assert.False(lcf.IsRaster)
                Assert.Equal("LandUse", lcf.SelectedIdentifierColumn)
                ' Only polygon index 0 (Forest) is in bounds.
                Assert.Equal({0}, lcf.PolygonsInBounds.ToArray())
                ' The output table has one row per class in bounds, read here by its INPUT_NAME
                ' column.
                Assert.Equal({"Forest"}, lcf.ValueToOutput.Rows.Cast(Of System.Data.DataRow).Select(Function(r) CStr(r(LandCoverFile.INPUT_NAME))).ToArray())
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub NewPercentImperviousLayerMakesItsFinalValuesRedraw()
            Dim dir = IO.Directory.CreateTempSubdirectory("vblc").FullName
            Try
                Dim g = IO.Path.Combine(dir, "g.g01.hdf")
                ' The shared RasMapper is cleared, so the geometry below is built with no map set
                ' by an earlier test in the process.
                SharedData.RasMapper = Nothing
                RasMapperLib.Scripting.Command.ParseExecute({"CreateGeometry", "GeometryFilename=" & g, "Title=Demo", "UnitSystem=si"})
                Dim geom As New RASGeometry(g)
                Dim redraws = 0
                ' Counts every DataChanged event the rasterizer raises after the handler is
                ' attached.
                AddHandler geom.PercentImperviousRasterizer.DataChanged, Sub(sender, e) redraws += 1
                geom.PercentImperviousLayer = New LandCoverLayer(IO.Path.Combine(dir, "imperv.hdf"))
                ' Setting the layer once raises exactly one event, even though imperv.hdf is never
                ' written to disk.
                Assert.Equal(1, redraws)
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

    End Class

End Namespace
