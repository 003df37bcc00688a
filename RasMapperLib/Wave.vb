''' <summary>
''' Tests whether a point lies in a triangle using barycentric weights, and interpolates the
''' vertices' Z and M values at that point; two adapter classes expose parallel X/Y arrays as
''' IPoints and ISegments. Every Contains, ComputeZ, ComputeM and ComputeZM overload funnels into
''' InterpolationWeights. The Compute methods reuse the weights from the containment test, so a
''' point is only interpolated after it is accepted. The adapters build a new PointM or SegmentM
''' from the stored arrays on each call.
''' </summary>
Public Structure TriangleShape
    Public pt0 As PointM
    Public pt1 As PointM
    Public pt2 As PointM
    ''' <summary>
    ''' Slack allowed on each weight so points on or just past an edge still count as inside; the
    ''' constructor defaults it to 1e-6, but a structure created without the constructor has 0.
    ''' </summary>
    Public tolerance As Double

    Public Sub New(apt0 As PointM, apt1 As PointM, apt2 As PointM,
                   Optional tol As Double = 0.000001)
        pt0 = apt0
        pt1 = apt1
        pt2 = apt2
        Me.tolerance = tol
    End Sub

    ''' <summary>
    ''' Replaces only the vertices and keeps the current tolerance, so one instance can be reused
    ''' for many triangles.
    ''' </summary>
    Public Sub Assign(apt0 As PointM, apt1 As PointM, apt2 As PointM)
        pt0 = apt0
        pt1 = apt1
        pt2 = apt2
    End Sub

    Public Function Contains(pt As PointM,
                        Optional ByRef lambda0 As Double = Nothing,
                        Optional ByRef lambda1 As Double = Nothing,
                        Optional ByRef lambda2 As Double = Nothing) As Boolean
        Return Contains(pt.X, pt.Y, lambda0, lambda1, lambda2)
    End Function

    Public Function Contains(
            ptx As Double, pty As Double, Optional ByRef lambda0 As Double = Nothing,
                        Optional ByRef lambda1 As Double = Nothing,
                        Optional ByRef lambda2 As Double = Nothing) As Boolean
        InterpolationWeights(ptx, pty, lambda0, lambda1, lambda2)

        ' Example: vertices (0,0),(1,0),(0,1) and point (0.25,0.25) give weights 0.5, 0.25 and
        ' 0.25, so the point is inside; point (1,1) gives lambda0 = -1 and is rejected.
        Return lambda0 >= -tolerance AndAlso lambda1 >= -tolerance AndAlso lambda2 >= -tolerance AndAlso
                lambda0 <= 1 + tolerance AndAlso lambda1 <= 1 + tolerance AndAlso lambda2 <= 1 + tolerance
    End Function

    Public Shared Function Contains(pt0 As PointM, pt1 As PointM, pt2 As PointM,
                               ptX As Double, ptY As Double,
                               Optional ByRef lambda0 As Double = Nothing,
                               Optional ByRef lambda1 As Double = Nothing,
                               Optional ByRef lambda2 As Double = Nothing) As Boolean
        ' The temporary triangle uses the default tolerance of 1e-6.
        Dim pg As New TriangleShape(pt0, pt1, pt2)
        Return pg.Contains(ptX, ptY, lambda0, lambda1, lambda2)
    End Function

    Public Sub InterpolationWeights(px As Double, py As Double, ByRef lambda0 As Double, ByRef lambda1 As Double,
                                    ByRef lambda2 As Double)
        ' Based on barycentric triangular interpolation,
        ' altho not sure if it uses geometric or mathematical positive angles.
        Dim denom As Double
        ' denom is twice the triangle's signed area. For collinear vertices it is 0, and the
        ' weights become infinite or NaN, which fail the range checks in Contains.
        denom = ((pt1.Y - pt2.Y) * (pt0.X - pt2.X) + (pt2.X - pt1.X) * (pt0.Y - pt2.Y))
        Dim dx_x2 As Double = px - pt2.X
        Dim dy_y2 As Double = py - pt2.Y
        lambda0 = ((pt1.Y - pt2.Y) * dx_x2 + (pt2.X - pt1.X) * dy_y2) / denom
        lambda1 = ((pt2.Y - pt0.Y) * dx_x2 + (pt0.X - pt2.X) * dy_y2) / denom
        ' The three weights always sum to 1, so the third is derived from the other two.
        lambda2 = 1 - lambda0 - lambda1
    End Sub

    Public Function ComputeZ(pt As PointM, ByRef Z As Double) As Boolean
        Return ComputeZ(pt.X, pt.Y, Z)
    End Function

    Public Function ComputeZ(ptx As Double, pty As Double, ByRef Z As Double) As Boolean
        Dim lambda0, lambda1, lambda2 As Double
        If Contains(ptx, pty, lambda0, lambda1, lambda2) Then
            ' Blends the vertex Z values by weight; when the point is outside, Z is left untouched
            ' and False is returned.
            Z = pt0.Z * lambda0 + pt1.Z * lambda1 + pt2.Z * lambda2
            Return True
        Else
            Return False
        End If
    End Function

    Public Function ComputeM(pt As PointM, ByRef m As Double) As Boolean
        Return ComputeM(pt.X, pt.Y, m)
    End Function

    Public Function ComputeM(ptx As Double, pty As Double, ByRef M As Double) As Boolean
        Dim lambda0, lambda1, lambda2 As Double
        If Contains(ptx, pty, lambda0, lambda1, lambda2) Then
            ' Same blend as ComputeZ, applied to the M values.
            M = pt0.M * lambda0 + pt1.M * lambda1 + pt2.M * lambda2
            Return True
        Else
            Return False
        End If
    End Function

    Public Function ComputeZM(pt As PointM, ByRef Z As Double, ByRef m As Double) As Boolean
        Return ComputeZM(pt.X, pt.Y, Z, m)
    End Function

    Public Function ComputeZM(ptx As Double, pty As Double, ByRef Z As Double, ByRef M As Double) As Boolean
        Dim lambda0, lambda1, lambda2 As Double
        If Contains(ptx, pty, lambda0, lambda1, lambda2) Then
            ' One weight computation serves both Z and M.
            Z = pt0.Z * lambda0 + pt1.Z * lambda1 + pt2.Z * lambda2
            M = pt0.M * lambda0 + pt1.M * lambda1 + pt2.M * lambda2
            Return True
        Else
            Return False
        End If
    End Function
End Structure
''' <summary>
''' takes the points constructed by VB and wraps it as a IPoint (VirtualPointMs) and ISegment (VirtualSegmentMs)
''' </summary>
''' <remarks></remarks>
Public Class VirtualPointMs : Implements IPoints
    ''' <summary>
    ''' Parallel coordinate arrays; _count may be smaller than the arrays, and only the first _count
    ''' entries are read.
    ''' </summary>
    Private _count As Integer
    Private _x() As Double
    Private _y() As Double


    ''' <summary>
    ''' dont use this as a Vb 6 thingie?
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(count As Integer, x() As Double, y() As Double)
        _count = count
        _x = x
        _y = y

    End Sub

    Public Function FirstPointM() As PointM Implements IPoints.FirstPointM
        ' Requires at least one coordinate in each array.
        Return New PointM(_x(0), _y(0))
    End Function

    Public Function LastPointM() As PointM Implements IPoints.LastPointM
        Dim index = _count - 1
        Return New PointM(_x(index), _y(index))
    End Function

    Public Function PointM(index As Integer) As PointM Implements IPoints.PointM
        Return New PointM(_x(index), _y(index))
    End Function

    Public Function ComputeExtent() As Extent Implements IPoints.ComputeExtent
        ' Each minimum starts at MaxValue and each maximum at MinValue, so any point replaces
        ' them. If _count is 0, the returned extent keeps these values, with each max below its
        ' min.
        Dim minx As Double = Double.MaxValue
        Dim maxX As Double = Double.MinValue
        Dim miny As Double = Double.MaxValue
        Dim maxY As Double = Double.MinValue
        For i = 0 To _count - 1
            Dim pt = PointM(i)
            If pt.X < minx Then minx = pt.X
            If pt.X > maxX Then maxX = pt.X
            If pt.Y < miny Then miny = pt.Y
            If pt.Y > maxY Then maxY = pt.Y
        Next
        ' Extent takes its arguments as maxX, minX, maxY, minY.
        Return New Extent(maxX, minx, maxY, miny)
    End Function

    Public Function PointMCount() As Integer Implements IPoints.PointMCount
        Return _count
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return _count
        End Get
    End Property

End Class

Public Class VirtualSegmentMs : Implements ISegments
    Private _count As Integer
    Private _x() As Double
    Private _y() As Double

    ''' <summary>
    ''' There is no count parameter; the segment count comes from the length of the X array.
    ''' </summary>
    Public Sub New(x() As Double, y() As Double)
        _x = x
        _y = y
    End Sub

    Public Function Segment(index As Integer) As SegmentM Implements ISegments.Segment
        Dim pt0 As New PointM(_x(index), _y(index))
        Dim pt1 As New PointM(_x(index + 1), _y(index + 1))
        ' Segment i joins coordinates i and i+1 and carries i as its index. Valid indexes run from
        ' 0 to SegmentCount - 1.
        Return New SegmentM(pt0, pt1, index)
    End Function

    Public Function SegmentCount() As Integer Implements ISegments.SegmentCount
        ' Five X values give four segments; the whole array length is used.
        Return _x.Count - 1
    End Function
End Class
