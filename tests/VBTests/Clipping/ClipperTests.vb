' Checks the integer polygon clipper and its offsetting companion on axis-aligned squares, judging
' results only by ring count and area. Square builds open rings, Area measures them, and each test
' adds rings to a Clipper or ClipperOffset, runs Execute into a list of rings and compares that
' list against expected numbers.
Imports RasMapperLib
Imports Xunit

Namespace Clipping

    ''' <summary>
    ''' The integer clipper GeoProcessing merges polygons with: two overlapping squares.
    ''' </summary>
    Public Class ClipperTests

        ''' <summary>
        ''' The corners go counterclockwise when y points up, starting at (x0, y0), and the first
        ''' point is not repeated because Area wraps back to it.
        ''' </summary>
        Private Shared Function Square(x0 As Long, y0 As Long, size As Long) As List(Of IntPoint)
            Return New List(Of IntPoint) From {New IntPoint(x0, y0), New IntPoint(x0 + size, y0), New IntPoint(x0 + size, y0 + size), New IntPoint(x0, y0 + size)}
        End Function

        ''' <summary>
        ''' Shoelace area, which ignores winding through Math.Abs. For Square(0, 0, 10) the four
        ''' cross terms are 0, 100, 100 and 0, so the sum is 200 and the area is 100.
        ''' </summary>
        Private Shared Function Area(ring As List(Of IntPoint)) As Double
            Dim a = 0.0
            For i = 0 To ring.Count - 1
                Dim p = ring(i), q = ring((i + 1) Mod ring.Count)
                ' Converting to Double before multiplying keeps large Long coordinates from
                ' overflowing the product.
                a += CDbl(p.X) * q.Y - CDbl(q.X) * p.Y
            Next
            Return Math.Abs(a / 2)
        End Function

        ''' <summary>
        ''' The squares overlap on the 5 by 5 block from (5, 5) to (10, 10), an area of 25. Union is
        ''' therefore 100 + 100 - 25 = 175 and difference is 100 - 25 = 75. Xor leaves two L-shaped
        ''' rings of 75 each, 150 in all.
        ''' </summary>
        <Theory>
        <InlineData(ClipType.ctUnion, 1, 175)>
        <InlineData(ClipType.ctIntersection, 1, 25)>
        <InlineData(ClipType.ctDifference, 1, 75)>
        <InlineData(ClipType.ctXor, 2, 150)>
        Public Sub OverlappingSquares(ct As ClipType, rings As Integer, totalArea As Double)
            Dim c As New Clipper()
            c.AddPath(Square(0, 0, 10), PolyType.ptSubject, True)
            c.AddPath(Square(5, 5, 10), PolyType.ptClip, True)
            Dim result As New List(Of List(Of IntPoint))
            c.Execute(ct, result, PolyFillType.pftNonZero, PolyFillType.pftNonZero)
            Assert.Equal(rings, result.Count)
            Assert.Equal(totalArea, result.Sum(Function(r) Area(r)))
        End Sub

        <Fact>
        Public Sub OffsetGrowsAClosedSquareAndClearStartsOver()
            Dim co As New ClipperOffset()
            co.AddPath(Square(0, 0, 10), PolyType.ptClip, True)
            Dim result As New List(Of List(Of IntPoint))
            ' A delta of 2 pushes each edge out by 2, so x reaches -2 and y reaches 12. The area
            ' falls between 100 + 4·20 + π·4 ≈ 192.6 for rounded corners and 14² = 196 for square
            ' ones, and the range admits either.
            co.Execute(result, 2)
            Assert.Single(result)
            Assert.Equal(-2, result(0).Min(Function(p) p.X))
            Assert.Equal(12, result(0).Max(Function(p) p.Y))
            Assert.InRange(Area(result(0)), 190.0, 196.0)

            Dim c As New Clipper()
            c.AddPath(Square(0, 0, 10), PolyType.ptSubject, True)
            ' Clear drops the subject added above. Because result still holds the offset ring, the
            ' empty assert also relies on Execute replacing the list's contents.
            c.Clear()
            c.Execute(ClipType.ctUnion, result, PolyFillType.pftNonZero, PolyFillType.pftNonZero)
            Assert.Empty(result)
        End Sub

    End Class

End Namespace
