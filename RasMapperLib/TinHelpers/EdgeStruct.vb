Namespace TinHelpers
    ''' <summary>
    ''' The Edge Triangulated Irregular Network (TIN) data structure represents a surface as a set of continuous, non-overlapping triangles. 
    ''' A triangle is one in which three data points determine a simple surface called a plane. 
    ''' A user has many choices for creating the best possible models of a terrain's surface since many different TINs can be derived from the same set of points.
    ''' </summary>
    Public Structure EdgeStruct
        ' EdgeStruct represents either the index of the end of a stub or basically just a line connecting
        ' an edge of the tin between two points.
        Public p0 As Integer
        Public p1 As Integer
        ''' <summary>
        ''' Keeps the order given, so the direction from p0 to p1 is whatever the caller passes.
        ''' </summary>
        Public Sub AssignPts(pt0 As Integer, pt1 As Integer)
            p0 = pt0 : p1 = pt1
        End Sub
    End Structure
End Namespace
