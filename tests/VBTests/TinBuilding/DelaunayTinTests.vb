Imports RasMapperLib
Imports Xunit

Namespace TinBuilding

    ''' <summary>
    ''' These tests build TINs with DelaunayTINFactory from a square perimeter and mass points, then
    ''' check coverage, interpolation, duplicate reporting and Z statistics.
    ''' </summary>
    Public Class DelaunayTinTests

        <Fact>
        Public Sub TinInterpolatesPlaneInsideTriangles()
            ' Z = x + 2y on every vertex: any point inside must sample the same plane.
            Dim z = Function(x As Double, y As Double) x + 2 * y
            ' The closed 10 by 10 square repeats its first vertex, so the clean TIN's total area
            ' must be 100.
            Dim perimeter As New Polygon(New PointMs({New PointM(0, 0, z(0, 0)), New PointM(10, 0, z(10, 0)), New PointM(10, 10, z(10, 10)), New PointM(0, 10, z(0, 10)), New PointM(0, 0, z(0, 0))}))
            Dim mass As New PointMs({New PointM(4, 6, z(4, 6))})
            Dim dtin = New DelaunayTINFactory(0.001).ComputeTIN(perimeter, Nothing, mass, Nothing)
            ' The clean TIN is taken from the factory result, and Math.Abs makes the area sum
            ' ignore each triangle's sign.
            Dim tin = dtin.MakeCleanTin()
            ' The triangles cover the perimeter exactly, none outside it.
            Assert.Equal(100.0, Enumerable.Range(0, tin.TriangleCount()).Sum(Function(i) Math.Abs(tin.TriangleArea(i))), 6)
            Dim pt As New PointM(3, 2)
            ' A negative index would mean no triangle was found; the index from dtin is then used
            ' on the clean TIN.
            Dim t = dtin.FindTriangleContainingPoint(pt)
            Assert.True(t >= 0)
            ' A plane through three points of z = x + 2y is that plane, so at (3, 2) it gives 3 +
            ' 4 = 7.
            Assert.Equal(z(3, 2), tin.TrianglePlane(t).Z(3, 2), 6)
        End Sub

        <Fact>
        Public Sub ClosedPerimeterReportsNoMassPointAsDuplicate()
            ' The perimeter's closing vertex repeats its first; that is not a mass point duplicate.
            Dim perimeter As New Polygon(New PointMs({New PointM(0, 0), New PointM(10, 0), New PointM(10, 10), New PointM(0, 10), New PointM(0, 0)}))
            ' The five mass points are distinct and none sits on a perimeter vertex.
            Dim mass As New PointMs({New PointM(2, 2), New PointM(4, 6), New PointM(6, 3), New PointM(8, 8), New PointM(5, 5)})
            Dim dupes As New List(Of Integer)
            ' MarkDuplicates receives the index of each duplicate found, so an empty list means
            ' none were reported.
            Dim dtin = New DelaunayTINFactory(0.001).ComputeTIN(perimeter, Nothing, mass, Nothing, MarkDuplicates:=Sub(i) dupes.Add(i))
            Assert.Empty(dupes)
        End Sub

        <Fact>
        Public Sub SurfaceStatisticsFollowNewElevations()
            ' The perimeter Z values are only 1 and 2, so a maximum of 3 can only come from the
            ' mass point.
            Dim perimeter As New Polygon(New PointMs({New PointM(0, 0, 1), New PointM(10, 0, 1), New PointM(10, 10, 2), New PointM(0, 10, 2), New PointM(0, 0, 1)}))
            Dim tin = New DelaunayTINFactory(0.001).ComputeTIN(perimeter, Nothing, New PointMs({New PointM(4, 6, 3)}), Nothing).MakeCleanTin()
            Assert.Equal(3.0, tin.SurfaceStatisticsZ.Maximum, 6)
            ' SetZ takes one value per point, so PointMCount sevens replace every elevation, and
            ' the maximum must follow them.
            tin.SetZ(Enumerable.Repeat(7.0F, tin.PointMCount).ToList())
            Assert.Equal(7.0, tin.SurfaceStatisticsZ.Maximum, 6)
        End Sub

    End Class

End Namespace
