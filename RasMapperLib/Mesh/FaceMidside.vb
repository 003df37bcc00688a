Namespace Mesh

    Public Structure FaceMidside
        Public Point As Point2Double ' Geometric midpoint of the face.
        ''' <summary>
        ''' A new instance has index 0 and a zero point.
        ''' </summary>
        Public SegmentIndex As Integer
    End Structure

End Namespace
