''' <summary>
''' A location on a polyline: the point, the index of the segment it lies on and the fraction
''' (0 at the segment's first point, 1 at its second) along that segment.
''' </summary>
Public Class PointOnPolyline
    Public Property PointM As PointM
    Public SegmentIndex As Integer
    Public Fraction As Double

    Public Sub New()
    End Sub

    Public Sub New(pt As PointM, segmentIndex As Integer, fraction As Double)
        PointM = pt
        Me.SegmentIndex = segmentIndex
        Me.Fraction = fraction
    End Sub

    Public Shared ReadOnly Property NullPointOnPolyline As PointOnPolyline
        Get
            Return New PointOnPolyline(PointM.NullPoint, -1, Double.NaN)
        End Get
    End Property

    Public Function IsValid() As Boolean
        Return SegmentIndex >= 0 AndAlso Not Double.IsNaN(Fraction)
    End Function

    ''' <summary>
    ''' Orders by segment index, then by fraction.
    ''' </summary>
    Public Shared Function Compare(a As PointOnPolyline, b As PointOnPolyline) As Integer
        If a.SegmentIndex <> b.SegmentIndex Then Return a.SegmentIndex.CompareTo(b.SegmentIndex)
        Return a.Fraction.CompareTo(b.Fraction)
    End Function

    ''' <summary>
    ''' True when this location comes before the other along the line.
    ''' </summary>
    Public Function LessThan(other As PointOnPolyline) As Boolean
        Return Compare(Me, other) < 0
    End Function

    Public Overrides Function ToString() As String
        Return $"{PointM} on segment {SegmentIndex} at {Fraction}"
    End Function
End Class
