''' <summary>
''' An ordered, growable list of points: the vertex store of polylines, polygons and TINs, with
''' the building and filtering helpers their callers use.
''' </summary>
Public Class PointMs
    Inherits List(Of PointM)
    Implements IPoints

    Public Sub New()
    End Sub

    Public Sub New(capacity As Integer)
        MyBase.New(capacity)
    End Sub

    Public Sub New(seg As SegmentM)
        MyBase.New({seg.A, seg.B})
    End Sub

    Public Sub New(points As IEnumerable(Of PointM))
        MyBase.New(points)
    End Sub

    ''' <summary>
    ''' Adds the point unless it equals (X and Y) the last one.
    ''' </summary>
    Public Sub AddNew(pt As PointM)
        If Count = 0 OrElse Not Me(Count - 1).EqualXY(pt) Then Add(pt)
    End Sub

    ''' <summary>
    ''' Adds both ends of the segment, A then B.
    ''' </summary>
    Public Overloads Sub Add(seg As SegmentM)
        Add(seg.A)
        Add(seg.B)
    End Sub

    Public Overloads Sub Add(x As Double, y As Double, z As Double)
        Add(New PointM(x, y, z))
    End Sub

    ''' <summary>
    ''' Adds the first count points of the coordinate arrays.
    ''' </summary>
    Public Overloads Sub AddRange(count As Integer, xs As Double(), ys As Double())
        For i = 0 To count - 1
            Add(New PointM(xs(i), ys(i)))
        Next
    End Sub

    Public Function Clone() As PointMs
        Return New PointMs(Me)
    End Function

    Public Function PointMCount() As Integer Implements IPoints.PointMCount
        Return Count
    End Function

    Public Function PointM(index As Integer) As PointM Implements IPoints.PointM
        Return Me(index)
    End Function

    Public Function FirstPointM() As PointM Implements IPoints.FirstPointM
        Return Me(0)
    End Function

    Public Function LastPointM() As PointM Implements IPoints.LastPointM
        Return Me(Count - 1)
    End Function

    Public Function SegmentCount() As Integer
        Return Math.Max(0, Count - 1)
    End Function

    Public Function Segment(index As Integer) As SegmentM
        Return New SegmentM(Me(index), Me(index + 1))
    End Function

    Public Function SegmentFirst() As SegmentM
        Return Segment(0)
    End Function

    Public Function SegmentLast() As SegmentM
        Return Segment(Count - 2)
    End Function

    Public Function ComputeExtent() As Extent Implements IPoints.ComputeExtent
        Return New Extent(DirectCast(Me, IEnumerable(Of PointM)))
    End Function

    Public Sub MaxMinXY(ByRef maxX As Double, ByRef minX As Double, ByRef maxY As Double, ByRef minY As Double)
        Dim e = ComputeExtent()
        maxX = e.MaxX : minX = e.MinX : maxY = e.MaxY : minY = e.MinY
    End Sub

    Public Function GetZ() As Double()
        Return Me.Select(Function(p) p.Z).ToArray()
    End Function

    Public Function GetM() As Double()
        Return Me.Select(Function(p) p.M).ToArray()
    End Function

    Public Sub SwapZM()
        For i = 0 To Count - 1
            Dim p = Me(i)
            Dim z = p.Z
            p.Z = p.M
            p.M = z
            Me(i) = p
        Next
    End Sub

    Public Sub Transform(transformer As Transform)
        For i = 0 To Count - 1
            Dim p = Me(i)
            transformer.TransformPointM(p)
            Me(i) = p
        Next
    End Sub

    ''' <summary>
    ''' The location the fraction (0 to 1) of the total length along the points.
    ''' </summary>
    Public Function PointAtFraction(fraction As Double) As PointOnPolyline
        Dim total = ComputeLength()
        Dim target = Math.Max(0, Math.Min(1, fraction)) * total
        Dim walked = 0.0
        For i = 0 To Count - 2
            Dim seg = Segment(i)
            Dim len = seg.Length
            If walked + len >= target OrElse i = Count - 2 Then
                Dim f = If(len > 0, Math.Min(1, (target - walked) / len), 0)
                Return New PointOnPolyline(seg.PointAtFraction(f), i, f)
            End If
            walked += len
        Next
        Return New PointOnPolyline(If(Count > 0, Me(0), RasMapperLib.PointM.NullPoint()), 0, 0)
    End Function

    Public Function PointMAtFraction(fraction As Double) As PointM
        Return PointAtFraction(fraction).PointM
    End Function

    ''' <summary>
    ''' Drops what lies before the location and starts the points there.
    ''' </summary>
    Public Sub TrimBeginning(pop As PointOnPolyline)
        RemoveRange(0, Math.Min(Count, pop.SegmentIndex + 1))
        Insert(0, pop.PointM)
    End Sub

    ''' <summary>
    ''' Drops what lies after the location and ends the points there.
    ''' </summary>
    Public Sub TrimEnd(pop As PointOnPolyline)
        Dim keep = Math.Min(Count, pop.SegmentIndex + 1)
        RemoveRange(keep, Count - keep)
        Add(pop.PointM)
    End Sub

    Public Sub ToImmediateWindow(label As String)
        Debug.WriteLine(label)
        For Each p In Me
            Debug.WriteLine($"{p.X}, {p.Y}, {p.Z}, {p.M}")
        Next
    End Sub

    ''' <summary>
    ''' Writes VB code that rebuilds these points (for reproducing a case in a test).
    ''' </summary>
    Public Sub WriteToImmediateWindowAsPointMsCode(name As String)
        Debug.WriteLine($"Dim {name} As New PointMs")
        For Each p In Me
            Debug.WriteLine($"{name}.Add(New PointM({p.X.ToString("R", Globalization.CultureInfo.InvariantCulture)}, {p.Y.ToString("R", Globalization.CultureInfo.InvariantCulture)}))")
        Next
    End Sub

    Public Overloads Sub CopyTo(target As IList(Of PointM))
        For Each p In Me
            target.Add(p)
        Next
    End Sub

    ''' <summary>
    ''' Appends all the points of a polyline, polygon or point set.
    ''' </summary>
    Public Overloads Sub AddRange(points As MultiPoint)
        MyBase.AddRange(points.Points())
    End Sub

    Public Overloads Sub Add(x As Double, y As Double)
        Add(New PointM(x, y))
    End Sub

    Public Overloads Sub Add(x As Double, y As Double, z As Double, m As Double)
        Add(New PointM(x, y, z, m))
    End Sub

    ''' <summary>
    ''' Reprojects the points in place (X and Y; Z and M are kept).
    ''' </summary>
    Public Sub Project(fromProjection As Geospatial.GDALAssist.Projection, toProjection As Geospatial.GDALAssist.Projection)
        If Count = 0 OrElse fromProjection Is Nothing OrElse toProjection Is Nothing Then Return
        Dim xy(Count * 2 - 1) As Double
        For i = 0 To Count - 1
            xy(2 * i) = Me(i).X
            xy(2 * i + 1) = Me(i).Y
        Next
        Geospatial.GDALAssist.Projector.TransformPoints(fromProjection, toProjection, xy)
        For i = 0 To Count - 1
            Dim p = Me(i)
            p.X = xy(2 * i)
            p.Y = xy(2 * i + 1)
            Me(i) = p
        Next
    End Sub

    ''' <summary>
    ''' Adds the first count points of parallel X and Y lists.
    ''' </summary>
    Public Overloads Sub AddRange(count As Integer, xs As IList(Of Double), ys As IList(Of Double))
        For i = 0 To count - 1
            Add(New PointM(xs(i), ys(i)))
        Next
    End Sub

    Public Overloads Sub AddRange(points As IList(Of PointM), skipFirst As Boolean, skipLast As Boolean)
        If points Is Nothing Then Return
        Dim first = If(skipFirst, 1, 0)
        Dim last = points.Count - If(skipLast, 2, 1)
        For i = first To last
            Add(points(i))
        Next
    End Sub

    ''' <summary>
    ''' Adds the point unless it lies within tolerance of the last one.
    ''' </summary>
    Public Overloads Sub Add(pt As PointM, tolerance As Double)
        If Count > 0 AndAlso Me(Count - 1).DistanceTo(pt) <= tolerance Then Return
        Add(pt)
    End Sub

    Public Overloads Sub AddRange(points As IList(Of PointM), tolerance As Double)
        If points Is Nothing Then Return
        For Each p In points
            If Count > 0 AndAlso Me(Count - 1).DistanceTo(p) <= tolerance Then Continue For
            Add(p)
        Next
    End Sub

    ''' <summary>
    ''' Adds the stretch of the polyline from one location on it to a later one: the start point,
    ''' the vertices between and the end point.
    ''' </summary>
    Public Overloads Sub AddRange(pline As IPoints, fromPop As PointOnPolyline, toPop As PointOnPolyline)
        Add(fromPop.PointM)
        For i = fromPop.SegmentIndex + 1 To toPop.SegmentIndex
            Add(pline.PointM(i))
        Next
        Add(toPop.PointM)
    End Sub

    Public Sub AddRangeReverse(points As IList(Of PointM))
        If points Is Nothing Then Return
        For i = points.Count - 1 To 0 Step -1
            Add(points(i))
        Next
    End Sub

    ''' <summary>
    ''' As AddRange(pline, fromPop, toPop), walked from toPop back to fromPop.
    ''' </summary>
    Public Sub AddRangeReverse(pline As IPoints, fromPop As PointOnPolyline, toPop As PointOnPolyline)
        Add(toPop.PointM)
        For i = toPop.SegmentIndex To fromPop.SegmentIndex + 1 Step -1
            Add(pline.PointM(i))
        Next
        Add(fromPop.PointM)
    End Sub

    ''' <summary>
    ''' Every crossing of these points' segments (A) with the other's (B), in segment order; result
    ''' is cleared first.
    ''' </summary>
    Public Sub Intersections(other As IList(Of PointM), result As List(Of PointIntersect))
        result.Clear()
        For i = 0 To Count - 2
            Dim a As New SegmentM(Me(i), Me(i + 1))
            For j = 0 To other.Count - 2
                Dim x, y, t1, t2 As Double
                If a.IntersectPoint(New SegmentM(other(j), other(j + 1)), x, y, t1, t2, 0) Then
                    result.Add(New PointIntersect(x, y, i, t1, j, t2))
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Cuts out the loops where the line crosses itself: the points between two crossing segments
    ''' give way to the crossing point.
    ''' </summary>
    Public Sub TrimSelfIntersections()
        Dim i = 0
        While i < Count - 3
            Dim a As New SegmentM(Me(i), Me(i + 1))
            Dim cut = False
            For j = Count - 2 To i + 2 Step -1
                Dim x, y, t1, t2 As Double
                If a.IntersectPoint(New SegmentM(Me(j), Me(j + 1)), x, y, t1, t2, 0) AndAlso t1 > 0 AndAlso t1 < 1 Then
                    RemoveRange(i + 1, j - i)
                    Insert(i + 1, New PointM(x, y))
                    cut = True
                    Exit For
                End If
            Next
            If Not cut Then i += 1
        End While
    End Sub

    ''' <summary>
    ''' Points every spacing along the line, from its first point to its last, into result.
    ''' </summary>
    Public Sub Resample(spacing As Double, result As PointMs)
        result.Clear()
        If Count = 0 Then Return
        result.Add(Me(0))
        If spacing > 0 Then
            Dim nextAt = spacing, walked = 0.0
            For i = 0 To Count - 2
                Dim seg As New SegmentM(Me(i), Me(i + 1))
                Dim len = seg.Length
                While len > 0 AndAlso nextAt < walked + len
                    result.Add(seg.PointAtFraction((nextAt - walked) / len))
                    nextAt += spacing
                End While
                walked += len
            Next
        End If
        If Count > 1 AndAlso Not result(result.Count - 1).EqualXY(Me(Count - 1)) Then result.Add(Me(Count - 1))
    End Sub

    Public Sub FilterXY(tolerance As Double)
        If Count < 3 Then Return
        Dim kept As New List(Of PointM)(Count) From {Me(0)}
        For i = 1 To Count - 1
            If kept(kept.Count - 1).DistanceTo(Me(i)) >= tolerance Then
                kept.Add(Me(i))
            ElseIf i = Count - 1 Then
                If kept.Count > 1 Then kept(kept.Count - 1) = Me(i) Else kept.Add(Me(i))
            End If
        Next
        Clear()
        MyBase.AddRange(kept)
    End Sub

    ''' <summary>
    ''' Inserts evenly spaced points (Z and M interpolated) so that no segment is longer than
    ''' maxSegmentLength.
    ''' </summary>
    Public Sub Densify(maxSegmentLength As Double)
        If Count < 2 OrElse Not maxSegmentLength > 0 Then Return
        Dim pts As New List(Of PointM)(Count) From {Me(0)}
        For i = 1 To Count - 1
            Dim seg As New SegmentM(Me(i - 1), Me(i))
            Dim n = CInt(Math.Ceiling(seg.Length / maxSegmentLength))
            For k = 1 To n - 1
                pts.Add(seg.PointAtFraction(k / n))
            Next
            pts.Add(Me(i))
        Next
        Clear()
        MyBase.AddRange(pts)
    End Sub

    ''' <summary>
    ''' Points every spacing along the line, starting at startDistance from its first point; the
    ''' last point of the line ends the list.
    ''' </summary>
    Public Function DiscretizeLine(spacing As Double, startDistance As Double) As PointMs
        Dim result As New PointMs
        If Count = 0 Then Return result
        If Count = 1 OrElse Not spacing > 0 Then Return New PointMs(Me)
        Dim target = startDistance, walked = 0.0
        For i = 1 To Count - 1
            Dim seg As New SegmentM(Me(i - 1), Me(i))
            Dim len = seg.Length
            While target <= walked + len
                result.Add(seg.PointAtFraction(If(len > 0, (target - walked) / len, 0)))
                target += spacing
            End While
            walked += len
        Next
        If result.Count = 0 OrElse Not result(result.Count - 1).EqualXY(Me(Count - 1)) Then result.Add(Me(Count - 1))
        Return result
    End Function

    Public Function ComputeLength() As Double
        Dim len = 0.0
        For i = 1 To Count - 1
            len += Me(i - 1).DistanceTo(Me(i))
        Next
        Return len
    End Function

    ''' <summary>
    ''' Signed area of the ring (shoelace): positive when counter-clockwise.
    ''' </summary>
    Public Function ComputeArea() As Double
        Dim a = 0.0
        For i = 0 To Count - 1
            Dim p = Me(i), q = Me((i + 1) Mod Count)
            a += p.X * q.Y - q.X * p.Y
        Next
        Return a / 2
    End Function

    ''' <summary>
    ''' One value per point.
    ''' </summary>
    Public Sub SetZ(zs As IList(Of Double))
        For i = 0 To Count - 1
            Dim p = Me(i)
            p.Z = zs(i)
            Me(i) = p
        Next
    End Sub

    Public Sub SetM(ms As IList(Of Double))
        For i = 0 To Count - 1
            Dim p = Me(i)
            p.M = ms(i)
            Me(i) = p
        Next
    End Sub

    Public Sub SetZM(zs As IList(Of Double), ms As IList(Of Double))
        SetZ(zs)
        SetM(ms)
    End Sub

    Public Sub SetZ(z As Double)
        SetZM(z, Double.NaN, True, False)
    End Sub

    Public Sub SetM(m As Double)
        SetZM(Double.NaN, m, False, True)
    End Sub

    Public Sub SetZM(z As Double, m As Double)
        SetZM(z, m, True, True)
    End Sub

    Private Sub SetZM(z As Double, m As Double, setZ As Boolean, setM As Boolean)
        For i = 0 To Count - 1
            Dim p = Me(i)
            If setZ Then p.Z = z
            If setM Then p.M = m
            Me(i) = p
        Next
    End Sub

    Public Sub RemoveZM()
        SetZM(Double.NaN, Double.NaN)
    End Sub

    Public Sub SetLinearZ(zStart As Double, zEnd As Double)
        SetLinear(zStart, zEnd, True, Double.NaN, Double.NaN, False)
    End Sub

    Public Sub SetLinearM(mStart As Double, mEnd As Double)
        SetLinear(Double.NaN, Double.NaN, False, mStart, mEnd, True)
    End Sub

    ''' <summary>
    ''' Z and M run linearly with distance along the points, from the start values at the first
    ''' point to the end values at the last.
    ''' </summary>
    Public Sub SetLinearZM(zStart As Double, zEnd As Double, mStart As Double, mEnd As Double)
        SetLinear(zStart, zEnd, True, mStart, mEnd, True)
    End Sub

    Private Sub SetLinear(zStart As Double, zEnd As Double, setZ As Boolean, mStart As Double, mEnd As Double, setM As Boolean)
        Dim total = ComputeLength(), walked = 0.0
        For i = 0 To Count - 1
            If i > 0 Then walked += Me(i - 1).DistanceTo(Me(i))
            Dim f = If(total > 0, walked / total, If(Count > 1, i / (Count - 1), 0.0))
            Dim p = Me(i)
            If setZ Then p.Z = zStart + (zEnd - zStart) * f
            If setM Then p.M = mStart + (mEnd - mStart) * f
            Me(i) = p
        Next
    End Sub

End Class

''' <summary>
''' PointMs' reverse add for any list of points.
''' </summary>
Public Module PointListExtensions
    <Runtime.CompilerServices.Extension>
    Public Sub AddRangeReverse(list As List(Of PointM), points As IList(Of PointM))
        If points Is Nothing Then Return
        For i = points.Count - 1 To 0 Step -1
            list.Add(points(i))
        Next
    End Sub
End Module
