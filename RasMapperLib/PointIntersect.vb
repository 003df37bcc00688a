Imports System.Runtime.InteropServices

''' <summary>
''' Class returned by a polyline intersection with a polyline.
''' </summary>
''' <remarks>
''' Represents an intersection point between two polylines. The intersection point is represented by a PointM (the point on the ground),
''' a SegmentIndex (the index of the first point that defines the segment of the polyline containing the intersection point) and a
''' Fraction (0 to 1, location on the segment from the first point to the second point along the segment of the intersection point).
''' Note that this class does not look at the M values of the first and second points (if any), instead it is the arc length (or perimeter)
''' as computed from the idealized polyline, such that the length is zero at the first point and increases along the segments to
''' the total length at the last point.
''' </remarks>
<System.Diagnostics.DebuggerDisplay("({Point.X}, {Point.Y})")>
<ComVisible(False)>
Public Class PointIntersect
    ''' <summary>
    ''' These fields are set only by the constructor, and the record never changes afterwards.
    ''' </summary>
    Private _pointM As PointM
    Private _ASegmentIndex As Integer
    Private _AFraction As Double
    Private _BSegmentIndex As Integer
    Private _BFraction As Double
    ''' <summary>
    ''' The fractions are stored as given, without range checks.
    ''' </summary>
    Public Sub New(x As Double, y As Double,
                   ASegmentIndex As Integer, AFraction As Double,
                   BSegmentIndex As Integer, BFraction As Double)
        _pointM = New PointM(x, y)
        _ASegmentIndex = ASegmentIndex
        _AFraction = AFraction
        _BSegmentIndex = BSegmentIndex
        _BFraction = BFraction
    End Sub
    ''' <summary>
    ''' The point of intersection.
    ''' </summary>
    ''' <remarks>The M value of the returned PointM is always NaN.</remarks>
    Public ReadOnly Property Point() As PointM
        Get
            Return _pointM
        End Get
    End Property
    ''' <summary>
    ''' The PointOnPolyline representation of this intersection point relative to the first polyline.
    ''' </summary>
    ''' <remarks>
    ''' This PointOnPolyline represents the point on the first polyline passed as
    ''' input to the FindIntersections method that created this PointIntersect.
    ''' See Also: BPointOnPolyline
    ''' </remarks>
    Public ReadOnly Property APointOnPolyline() As PointOnPolyline
        Get
            ' Builds a new PointOnPolyline on every call, so two reads give two distinct
            ' objects built from the same _pointM. The same holds for BPointOnPolyline.
            Return New PointOnPolyline(_pointM, _ASegmentIndex, _AFraction)
        End Get
    End Property
    ''' <summary>
    ''' The PointOnPolyline representation of this intersection point relative to the second polyline.
    ''' </summary>
    ''' <remarks>
    ''' This PointOnPolyline represents the point on the second polyline passed as
    ''' input to the FindIntersections method that created this PointIntersect.
    ''' See Also: APointOnPolyline
    ''' </remarks>
    Public ReadOnly Property BPointOnPolyline() As PointOnPolyline
        Get
            Return New PointOnPolyline(_pointM, _BSegmentIndex, _BFraction)
        End Get
    End Property
    ''' <summary>
    ''' The segment index of the first polyline.
    ''' </summary>
    ''' <remarks>
    ''' This is the segment starting point index that defines the segment on the first polyline that contains the intersection point
    ''' computed by a call to PolylineGeometry.FindIntersections; see the Remarks on that method for more information.
    ''' </remarks>
    Public ReadOnly Property ASegmentIndex() As Integer
        Get
            Return _ASegmentIndex
        End Get
    End Property

    ''' <summary>
    ''' The segment index of the second polyline.
    ''' </summary>
    ''' <remarks>
    ''' This is the segment starting point index that defines the segment on the second polyline that contains the intersection point
    ''' computed by a call to PolylineGeometry.FindIntersections; see the Remarks on that method for more information.
    ''' </remarks>
    Public ReadOnly Property BSegmentIndex() As Integer
        Get
            Return _BSegmentIndex
        End Get
    End Property
    ''' <summary>
    ''' The fractional location of the intersection point on the first polyline from point A to point B on the segment of the first polyline.
    ''' </summary>
    Public ReadOnly Property AFraction() As Double
        Get
            Return _AFraction
        End Get
    End Property
    ''' <summary>
    ''' The fractional location of the intersection point on the second polyline from point A to point B on the segment of the first polyline.
    ''' </summary>
    Public ReadOnly Property BFraction() As Double
        Get
            Return _BFraction
        End Get
    End Property

    ''' <summary>
    ''' Orders intersections along the first polyline, by segment index and then by fraction
    ''' within the segment, for use with List.Sort. Segment 2 at 0.9 comes before segment 3 at
    ''' 0.1. The B values are ignored, so intersections at the same A position compare equal.
    ''' </summary>
    Public Shared Function CompareA(pi1 As PointIntersect, pi2 As PointIntersect) As Integer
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
    End Function

    ''' <summary>
    ''' Gives the same ordering along the second polyline, ignoring the A values.
    ''' </summary>
    Public Shared Function CompareB(pi1 As PointIntersect, pi2 As PointIntersect) As Integer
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
    End Function

End Class
