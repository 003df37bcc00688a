Imports RasMapperLib
Imports Xunit

Namespace Primitives

    Public Class PolygonPolylineTests

        Private Shared Function Square() As Polygon
            Return New Polygon(New PointMs({New PointM(0, 0), New PointM(10, 0), New PointM(10, 10), New PointM(0, 10), New PointM(0, 0)}))
        End Function

        <Fact>
        Public Sub PolygonAreaAndContainment()
            Dim pgon = Square()
            Assert.Equal(100.0, Math.Abs(pgon.Area), 6)
            Assert.True(pgon.Contains(5, 5))
            Assert.False(pgon.Contains(15, 5))
        End Sub

        <Fact>
        Public Sub PolylineLengthAndIntersection()
            Dim a = New Polyline(New PointMs({New PointM(0, 0), New PointM(10, 10)}))
            Dim b = New Polyline(New PointMs({New PointM(0, 10), New PointM(10, 0)}))
            Assert.Equal(Math.Sqrt(200), a.Length, 6)
            Dim hit = a.GetLineIntersection(b)
            Assert.NotNull(hit)
            Assert.Equal(5.0, hit.Point.X, 6)
            Assert.Equal(5.0, hit.Point.Y, 6)
        End Sub

        <Fact>
        Public Sub SpatialIndexFindsOnlyNearbyKeys()
            Dim idx As New SpatialIndex(Of Integer)(New Extent(100, 0, 100, 0), 100)
            idx.Add(5, 5, 1)
            idx.Add(95, 95, 2)
            Dim found = idx.GetElements(New Extent(10, 0, 10, 0))
            Assert.Equal({1}, found.ToArray())
        End Sub

    End Class

End Namespace
