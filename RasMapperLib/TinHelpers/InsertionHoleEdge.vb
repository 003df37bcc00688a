Namespace TinHelpers
    ''' <summary>
    ''' This structure holds unit triangles during triangulation. The are triangles that lie on an edge of a temporary hole.
    ''' </summary>
    Public Structure InsertionHoleEdge
        ''' <summary>
        ''' Point indexes of one hole edge, with the triangle indexes on its outside and inside kept
        ''' in constructor order.
        ''' </summary>
        Public p0 As Integer
        Public p1 As Integer
        Public outsideTriangle As Integer
        Public insideTriangle As Integer
        Public Sub New(p0 As Integer, p1 As Integer, atOutside As Integer, atInside As Integer)
            Me.p0 = p0 : Me.p1 = p1 : Me.outsideTriangle = atOutside : Me.insideTriangle = atInside
        End Sub
    End Structure

End Namespace
