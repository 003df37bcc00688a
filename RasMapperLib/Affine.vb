''' <summary>
''' Maps points so that the segment curSegment lands on transSegment. Each point's offset from the
''' current segment's start A is rotated by the bearing difference, scaled by the ratio of the
''' segment lengths, and added to the target segment's start. A point at curSegment.A therefore maps
''' exactly onto transSegment.A. InverseTransform swaps the two segments.
''' </summary>
Public Class Affine
    Inherits Transform

    Private _cur, _trans As SegmentM
    Public ReadOnly AngleRotationDegrees As Double
    Private _sinRotationAngle, _cosRotationAngle, _scale As Double

    Public Sub New(curSegment As SegmentM,
                   transSegment As SegmentM)
        Me._cur = curSegment
        Me._trans = transSegment

        Dim angdiff = transSegment.Bearing() - curSegment.Bearing()
        Me.AngleRotationDegrees = angdiff * 180 / Math.PI
        Me._sinRotationAngle = Math.Sin(angdiff)
        Me._cosRotationAngle = Math.Cos(angdiff)

        ' A zero-length current segment gives no usable length ratio, so the scale stays 1 and
        ' only rotation and translation apply.
        If curSegment.Length > 0 Then
            Me._scale = transSegment.Length / curSegment.Length
        Else
            Me._scale = 1
        End If
    End Sub

    Public Overrides Sub TransformPointM(ByRef PointM As PointM)
        Dim dx = PointM.X - Me._cur.A.X
        Dim dy = PointM.Y - Me._cur.A.Y

        PointM.X = Me._trans.A.X + (dx * Me._cosRotationAngle - dy * Me._sinRotationAngle) * Me._scale
        PointM.Y = Me._trans.A.Y + (dx * Me._sinRotationAngle + dy * Me._cosRotationAngle) * Me._scale
    End Sub

    Public Overrides Function InverseTransform() As Transform
        Return New Affine(Me._trans, Me._cur)
    End Function

End Class
