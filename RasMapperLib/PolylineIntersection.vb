' Records a point where a segment of one polyline (A) crosses a segment of another (B), keeping
' for each side the polyline index, the segment index and the fraction along that segment. The A
' and B properties rebuild a PointOnPolyline for either side around the shared point. CompareA and
' CompareB order intersections along one side's polylines.
Imports System.Runtime.InteropServices

''' <summary>
''' Keeps the structure out of COM type exposure.
''' </summary>
<ComVisible(False)>
Public Structure PolylineIntersection

    Public ReadOnly Point As PointM
    Public ReadOnly APolylineIndex As Integer
    Public ReadOnly ASegmentIndex As Integer
    Public ReadOnly AFraction As Double
    Public ReadOnly BPolylineIndex As Integer
    Public ReadOnly BSegmentIndex As Integer
    Public ReadOnly BFraction As Double

    Public Sub New(point As PointM, aPolylineIndex As Integer, aSegmentIndex As Integer, aFraction As Double, bPolylineIndex As Integer, bSegmentIndex As Integer, bFraction As Double)
        Me.Point = point
        Me.APolylineIndex = aPolylineIndex
        Me.ASegmentIndex = aSegmentIndex
        Me.AFraction = aFraction
        Me.BPolylineIndex = bPolylineIndex
        Me.BSegmentIndex = bSegmentIndex
        Me.BFraction = bFraction
    End Sub

    Public ReadOnly Property APointOnPolyline As PointOnPolyline
        Get
            Return New PointOnPolyline(Me.Point, ASegmentIndex, AFraction)
        End Get
    End Property

    Public ReadOnly Property BPointOnPolyline As PointOnPolyline
        Get
            Return New PointOnPolyline(Me.Point, BSegmentIndex, BFraction)
        End Get
    End Property

    ''' <summary>
    ''' Orders by polyline index, then segment index, then fraction, and returns 0 only when all
    ''' three match. (0, 2, 0.5) sorts before (0, 2, 0.7), and (1, 0, 0.0) after (0, 5, 0.9). The
    ''' signature fits Comparison(Of PolylineIntersection), so it can be passed to List.Sort.
    ''' </summary>
    Public Shared Function CompareA(pi1 As PolylineIntersection, pi2 As PolylineIntersection) As Integer
        If pi1.APolylineIndex < pi2.APolylineIndex Then
            Return -1
        ElseIf pi1.APolylineIndex = pi2.APolylineIndex Then
            If pi1.ASegmentIndex < pi2.ASegmentIndex Then
                Return -1
            ElseIf pi1.ASegmentIndex = pi2.ASegmentIndex Then
                If pi1.AFraction < pi2.AFraction Then
                    Return -1
                ElseIf pi1.AFraction = pi2.AFraction Then
                    Return 0
                Else
                    Return 1
                End If
            Else
                Return 1
            End If
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Same ordering as CompareA, applied to the B side's fields.
    ''' </summary>
    Public Shared Function CompareB(pi1 As PolylineIntersection, pi2 As PolylineIntersection) As Integer
        If pi1.BPolylineIndex < pi2.BPolylineIndex Then
            Return -1
        ElseIf pi1.BPolylineIndex = pi2.BPolylineIndex Then
            If pi1.BSegmentIndex < pi2.BSegmentIndex Then
                Return -1
            ElseIf pi1.BSegmentIndex = pi2.BSegmentIndex Then
                If pi1.BFraction < pi2.BFraction Then
                    Return -1
                ElseIf pi1.BFraction = pi2.BFraction Then
                    Return 0
                Else
                    Return 1
                End If
            Else
                Return 1
            End If
        Else
            Return 1
        End If
    End Function

End Structure
