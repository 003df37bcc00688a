Imports RasMapperLib
Imports Xunit

Namespace Geometry

    Public Class PointMTests

        <Fact>
        Public Sub TryParseFillsMissingZAndMWithNaN()
            Dim pt As PointM = Nothing
            ' An empty third field leaves Z as NaN while the fourth field still sets M.
            Assert.True(PointM.TryParse("1,2,,5", pt))
            Assert.Equal(1.0, pt.X)
            Assert.Equal(2.0, pt.Y)
            Assert.True(Double.IsNaN(pt.Z))
            Assert.Equal(5.0, pt.M)
            ' A lone value with no Y is refused.
            Assert.False(PointM.TryParse("1", pt))
        End Sub

    End Class

    Public Class RasterMTests

        <Fact>
        Public Sub CreateRegisteredRasterAddsWholeCellsOnEachSide()
            ' 2 x 2 cells of 10 over x 0..20, y 0..20; the new corners lie 1.5 and 0.5 cells out.
            Dim r As New RasterM(New PointM(0, 20), 2, 2, 10)
            ' The corners are rounded outward to whole cells: -15 becomes -20 and 25 becomes 30,
            ' while 35 becomes 40 and -5 becomes -10, giving 50 / 10 = 5 rows and 5 columns.
            Dim big = r.CreateRegisteredRaster(New PointM(-15, 35), New PointM(25, -5))
            Assert.Equal(-20.0, big.MinX)
            Assert.Equal(30.0, big.MaxX)
            Assert.Equal(-10.0, big.MinY)
            Assert.Equal(40.0, big.MaxY)
            Assert.Equal(5, big.Rows)
            Assert.Equal(5, big.Cols)
        End Sub

        <Fact>
        Public Sub PlotCellGridlinesOnItsOwnGridStaysInsideTheBuffer()
            ' The last horizontal and vertical lines lie on the bottom and right edges.
            Dim r As New RasterM(New PointM(0, 20), 2, 2, 10)
            ' One colour slot for each of the 2 by 2 cells.
            Dim colors(3) As Integer
            ' Every slot gets colour 7, and the gridlines on the bottom and right edges must not
            ' write past the four-element buffer.
            r.PlotCellGridlines(r, colors, 7)
            Assert.Equal({7, 7, 7, 7}, colors)
        End Sub

    End Class

End Namespace
