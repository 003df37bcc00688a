Imports RasMapperLib.TinHelpers

''' <summary>
''' A triangulation as DelaunayTINFactory builds it: the points (the first
''' DelaunayTINFactory.SUPER_POINT_COUNT of them are the enclosing super points) and the working
''' triangles, some marked deleted (outside the perimeter). Containment tests treat deleted
''' triangles as outside; MakeCleanTin gives the finished Tin.
''' </summary>
Public Class DevelopmentTin

    Public ReadOnly Property Triangles As List(Of DevelopmentTriangle)
    Public ReadOnly Property Points As PointMs
    Public ReadOnly Property Extent As Extent

    ''' <param name="extent">Without it, the extent of the points.</param>
    Public Sub New(triangles As List(Of DevelopmentTriangle), points As PointMs, Optional extent As Extent = Nothing)
        Me.Triangles = triangles
        Me.Points = points
        Me.Extent = If(extent, New Extent(points))
    End Sub

    Public Function PointMCount() As Integer
        Return Points.Count
    End Function

    Public Function PointM(index As Integer) As PointM
        Return Points(index)
    End Function

    Public Function TriangleCount() As Integer
        Return Triangles.Count
    End Function

    Public Function Triangle(index As Integer) As DevelopmentTriangle
        Return Triangles(index)
    End Function

    ''' <summary>
    ''' Drops the deleted triangles and renumbers the neighbour links (a link to a dropped
    ''' triangle becomes -1).
    ''' </summary>
    Public Sub RemoveDeletedTriangles()
        Dim newIndex(Triangles.Count - 1) As Integer
        Dim kept As New List(Of DevelopmentTriangle)
        For i = 0 To Triangles.Count - 1
            If Triangles(i).IsDeleted() Then
                newIndex(i) = -1
            Else
                newIndex(i) = kept.Count
                kept.Add(Triangles(i))
            End If
        Next
        Dim remap = Function(t As Integer) If(t < 0, -1, newIndex(t))
        For Each t In kept
            t.at0 = remap(t.at0)
            t.at1 = remap(t.at1)
            t.at2 = remap(t.at2)
        Next
        Triangles.Clear()
        Triangles.AddRange(kept)
    End Sub

    Private Sub TrianglePoints(t As Integer, ByRef a As PointM, ByRef b As PointM, ByRef c As PointM)
        Dim tri = Triangles(t)
        a = Points(tri.p0)
        b = Points(tri.p1)
        c = Points(tri.p2)
    End Sub

    Public Function TriangleCentroid(t As Integer) As PointM
        Dim a, b, c As PointM
        TrianglePoints(t, a, b, c)
        Return New PointM((a.X + b.X + c.X) / 3, (a.Y + b.Y + c.Y) / 3)
    End Function

    ''' <summary>
    ''' Centre of the triangle's circumcircle.
    ''' </summary>
    Public Function TriangleCircumcircle(t As Integer) As PointM
        Dim a, b, c As PointM
        TrianglePoints(t, a, b, c)
        Dim x, y As Double
        CircleM.ComputeCenter(a, b, c, x, y)
        Return New PointM(x, y)
    End Function

    ''' <summary>
    ''' The point after p in triangle t (p0, p1, p2 order).
    ''' </summary>
    Public Function TrianglePointAfterPoint(t As Integer, p As Integer) As Integer
        Dim tri = Triangles(t)
        If tri.p0 = p Then Return tri.p1
        If tri.p1 = p Then Return tri.p2
        Return tri.p0
    End Function

    ''' <summary>
    ''' The triangles that are not deleted, each as a polygon (for looking at a triangulation).
    ''' </summary>
    Public Function DebugExportTrisAsPolygonLayer(name As String) As List(Of Polygon)
        Dim pgons As New List(Of Polygon)
        For t = 0 To Triangles.Count - 1
            Dim tri = Triangles(t)
            If tri.IsDeleted Then Continue For
            pgons.Add(New Polygon(New PointMs({Points(tri.p0), Points(tri.p1), Points(tri.p2)})))
        Next
        Return pgons
    End Function

    Public Function Edge(t As Integer, e As Integer) As SegmentM
        Dim tri = Triangles(t)
        Dim pts = {tri.p0, tri.p1, tri.p2}
        Return New SegmentM(Points(pts(e)), Points(pts((e + 1) Mod 3)))
    End Function

    ''' <summary>
    ''' Index of a triangle holding the point (on its edge counts), or -1.
    ''' </summary>
    Public Function FindTriangleContainingPoint(pt As PointM) As Integer
        For t = 0 To Triangles.Count - 1
            Dim a, b, c As PointM
            TrianglePoints(t, a, b, c)
            Dim d1 = Utilities.Vector.CrossProduct(a, b, pt)
            Dim d2 = Utilities.Vector.CrossProduct(b, c, pt)
            Dim d3 = Utilities.Vector.CrossProduct(c, a, pt)
            Dim hasNeg = d1 < 0 OrElse d2 < 0 OrElse d3 < 0
            Dim hasPos = d1 > 0 OrElse d2 > 0 OrElse d3 > 0
            If Not (hasNeg AndAlso hasPos) Then Return t
        Next
        Return -1
    End Function

    ''' <summary>
    ''' True when the point lies in a triangle that is not deleted.
    ''' </summary>
    Public Function ContainsPoint(pt As PointM) As Boolean
        If Extent IsNot Nothing AndAlso Not Extent.Contains(pt) Then Return False
        Dim t = FindTriangleContainingPoint(pt)
        Return t <> -1 AndAlso Not Triangles(t).IsDeleted()
    End Function

    ''' <summary>
    ''' As ContainsPoint, but a point within tolerance of an edge of a deleted triangle around
    ''' its triangle's corners counts as outside.
    ''' </summary>
    Public Function ContainsPointBufferedFavorOutOfBounds(pt As PointM, tolerance As Double) As Boolean
        If Extent IsNot Nothing AndAlso Not Extent.Contains(pt) Then Return False
        Dim t = FindTriangleContainingPoint(pt)
        If t = -1 OrElse Triangles(t).IsDeleted() Then Return False
        Return Not NearEdgeOf(pt, t, tolerance, deleted:=True)
    End Function

    ''' <summary>
    ''' As ContainsPoint, but a point in a deleted triangle within tolerance of an edge of a live
    ''' triangle around its triangle's corners counts as inside.
    ''' </summary>
    Public Function ContainsPointBufferedFavorInBounds(pt As PointM, tolerance As Double) As Boolean
        Dim t = FindTriangleContainingPoint(pt)
        If t = -1 Then Return False
        If Not Triangles(t).IsDeleted() Then Return True
        Return NearEdgeOf(pt, t, tolerance, deleted:=False)
    End Function

    Private Function NearEdgeOf(pt As PointM, t As Integer, tolerance As Double, deleted As Boolean) As Boolean
        Dim tri = Triangles(t)
        For Each p In {tri.p0, tri.p1, tri.p2}
            For Each o In TrianglesAroundPoint(p, t)
                If Triangles(o).IsDeleted() <> deleted Then Continue For
                For e = 0 To 2
                    If Edge(o, e).DistanceToPoint(pt) < tolerance Then Return True
                Next
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' The triangles having the point as a corner, counter-clockwise from startTriangle (a full
    ''' ring for an inner point; for a point on the hull, from one open side to the other).
    ''' </summary>
    Public Function TrianglesAroundPoint(ptIdx As Integer, startTriangle As Integer) As List(Of Integer)
        Dim o As New List(Of Integer)
        Dim flag As Boolean
        Dim nxt = startTriangle
        Do
            o.Add(nxt)
            nxt = Triangles(nxt).GetCCWTriangle(ptIdx, flag)
        Loop While nxt <> startTriangle AndAlso nxt >= 0 AndAlso o.Count <= Triangles.Count
        If nxt = startTriangle Then Return o
        o.RemoveAt(0)
        nxt = startTriangle
        Do
            o.Insert(0, nxt)
            nxt = Triangles(nxt).GetCWTriangle(ptIdx, flag)
        Loop While nxt >= 0 AndAlso o.Count <= Triangles.Count
        Return o
    End Function

    Private Function OtherPoint(t As Integer, ptIdx As Integer, nextCCW As Boolean) As Integer
        Dim tri = Triangles(t)
        Dim pts = {tri.p0, tri.p1, tri.p2}
        Dim i = Array.IndexOf(pts, ptIdx)
        Return pts(If(nextCCW, (i + 1) Mod 3, (i + 2) Mod 3))
    End Function

    ''' <summary>
    ''' The edges from the point, counter-clockwise: each as (triangle before the edge, the point
    ''' at the edge's other end, triangle after the edge); -1 where there is no triangle (hull).
    ''' </summary>
    Public Function TriEdgeTri(ptIdx As Integer, triIdx As Integer) As List(Of Tuple(Of Integer, Integer, Integer))
        Dim ring = TrianglesAroundPoint(ptIdx, triIdx)
        Dim o As New List(Of Tuple(Of Integer, Integer, Integer))
        Dim flag As Boolean
        For Each t In ring
            o.Add(Tuple.Create(Triangles(t).GetCWTriangle(ptIdx, flag), OtherPoint(t, ptIdx, True), t))
        Next
        Dim last = ring(ring.Count - 1)
        Dim lastPt = OtherPoint(last, ptIdx, False)
        If lastPt <> o(0).Item2 Then o.Add(Tuple.Create(last, lastPt, Triangles(last).GetCCWTriangle(ptIdx, flag)))
        Return o
    End Function

    ''' <summary>
    ''' Writes the finished TIN's elevations into the raster cells it covers (see Tin.Rasterize).
    ''' </summary>
    Public Function Rasterize(raster As RasterM, values() As Single) As Boolean
        Return MakeCleanTin().Rasterize(raster, values)
    End Function

    ''' <summary>
    ''' The finished TIN: the live triangles, without the super points.
    ''' </summary>
    Public Function MakeCleanTin() As Tin
        Return MakeTin(includeDeleted:=False)
    End Function

    ''' <summary>
    ''' As MakeCleanTin, keeping the deleted triangles (to look at how the TIN was built).
    ''' </summary>
    Public Function MakeTinWithDeletedTris() As Tin
        Return MakeTin(includeDeleted:=True)
    End Function

    Private Function MakeTin(includeDeleted As Boolean) As Tin
        Dim superCount = DelaunayTINFactory.SUPER_POINT_COUNT
        Dim pts As New PointMs(Points.Skip(superCount))
        Dim tris As New List(Of TriangleStruct)
        For Each t In Triangles
            If t.p0 < superCount OrElse t.p1 < superCount OrElse t.p2 < superCount Then Continue For
            If t.IsDeleted() AndAlso Not includeDeleted Then Continue For
            Dim ts As New TriangleStruct
            ts.AssignPoints(t.p0 - superCount, t.p1 - superCount, t.p2 - superCount)
            tris.Add(ts)
        Next
        Dim tin As New Tin(pts, tris.ToArray())
        tin.ComputeEdgesAndAdjacentTriangles()
        Return tin
    End Function

End Class
