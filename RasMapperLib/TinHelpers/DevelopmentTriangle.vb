Namespace TinHelpers
    ''' <summary>
    ''' This class is used as a temp triangle during triangulation.
    ''' </summary>
    Public Class DevelopmentTriangle
        ' A triangle has three points with indexes p0, p1, p2
        ' three adjacent triangles at0, at1, at2 that correspond to the edges across from the point with the same index
        ' i.e. edge 0 between points 1 & 2 is next to triangle at0, edge 1 that goes between points 0 & 2 is next to
        ' triangle at1, etc...
        '
        ' Points are in CCW order so that the cross product of (a-b)*(a-c) gives a normal that points up from the 
        ' triangle p0, p1, p2.
        Public p0 As Integer
        Public p1 As Integer
        Public p2 As Integer
        Public at0 As Integer
        Public at1 As Integer
        Public at2 As Integer
        ''' <summary>
        ''' Holds bits telling us if edges 0,1, or 2 are breaklines and
        ''' if the triangle geq deleted.
        ''' </summary>
        Private Flags As Byte
        ''' <summary>
        ''' Bits 1, 2 and 4 mark edges 0, 1 and 2 as breaklines. Bits 8, 16 and 32 mark the same
        ''' edges as perimeters, and bit 64 marks the triangle deleted.
        ''' </summary>
        Public Function GetFlags() As Byte
            Return Flags
        End Function
        ''' <summary>
        ''' Create a triangle by setting the three point indexes and the three adjacent triangle indices.
        ''' The points are stored in CCW order, where edge 0 is between
        ''' points 1 & 2, edge 1 is between points 2 & 0 and edge 2 is between points 0 & 1.
        ''' </summary>
        ''' <param name="at0">the triangle that is to the left of edge 0</param>
        ''' <param name="at1">the triangle that is to the left of edge 1</param>
        ''' <param name="at2">The triangle that is to the left of edge 2.</param>
        Public Sub New(p0 As Integer, p1 As Integer, p2 As Integer, at0 As Integer, at1 As Integer, at2 As Integer)
            Me.p0 = p0 : Me.p1 = p1 : Me.p2 = p2 : Me.at0 = at0 : Me.at1 = at1 : Me.at2 = at2
            ' All edges start out as interior edges. Some edges become perimeters as points are added.
            ' Some edges are breaklines.
            Flags = 0
        End Sub
        ''' <summary>
        ''' Changes the adjacent triangle (AT0..AT2) that has the value SourceVal to have a value of DestVal instead.
        ''' AT triangles are the ones that are across the edges of this triangle from the point with the same index. i.e
        ''' At0 is the triangle next to edge 0 that triangle is to the left of the directed edge pointing from P0 to P1.
        ''' </summary>
        ''' <param name="sourceVal">Oringial value of At(X)</param>
        ''' <param name="destVal">value that At(X) should have after calling this function</param>
        Public Sub ChangeAT(sourceVal As Integer, destVal As Integer)
            ' Only the first slot holding sourceVal is changed. Throwing when none matches
            ' surfaces a broken adjacency at once.
            If (at0 = sourceVal) Then at0 = destVal : Return
            If (at1 = sourceVal) Then at1 = destVal : Return
            If (at2 = sourceVal) Then at2 = destVal : Return
            Throw New ArgumentException("Triangle " & sourceVal.ToString() & " does not exist as an AT triangle.")
        End Sub
        ''' <summary>
        ''' Finds the adjacent triangle x, y, or z of this triangle and returns the triangle index that shares the edge.
        '''returns the index of the adjacent triangle that is adjacent to edge at012 which
        ''' must be 0, 1 or 2.
        ''' </summary>
        ''' <param name="at012">0, 1 or 2 depending on the edge we are interested in</param>
        Public Function AdjacentTriangleIdx(at012 As Integer) As Integer
            ' Any value other than 0, 1 or 2 throws.
            If (at012 = 0) Then Return at0 Else If (at012 = 1) Then Return at1 Else If (at012 = 2) Then Return at2 Else Throw New ArgumentException("at012")
        End Function
        ''' <summary>
        ''' Returns the point index of the point pt(0,1,2) of this triangle. pt012 must be 0,1 or 2 or we throw an
        ''' "invalid argument" exception. 
        ''' </summary>
        ''' <param name="pt012">must be 0, 1 or 2 to specify which of the three points we want</param>
        Public Function AdjacentPointIdx(pt012 As Integer) As Integer
            If (pt012 = 0) Then
                Return p0
            ElseIf (pt012 = 1) Then
                Return p1
            ElseIf (pt012 = 2) Then
                Return p2
            Else
                Throw New ArgumentException("pt012")
            End If
        End Function
        ''' <summary>
        ''' when ever a triangle is dropped from consideration we set the Flags delete flag. 
        ''' Generally if a triangle is not valid because stubs and their triangles but also some triangles
        ''' are deleted because the triangle is relatively large and has a vertex close to a break
        ''' line so we wanted to drop the triangle with that point and create smaller ones to minimize
        ''' the estimate of the edge.
        ''' </summary>
        ''' <returns>Returns true iff the triangle should no longer be considered in calculations.</returns>

        Public Function IsDeleted() As Boolean
            Return (Flags And 64) <> 0
        End Function

        ''' <summary>
        ''' Marks this triangle as no longer being part of the TIN. 
        ''' </summary>
        Public Sub MarkDeleted()
            ' Deleting keeps the edge bits, so a deleted triangle still reports its breaklines and
            ' perimeters.
            Flags = CByte(Flags Or 64)
        End Sub
        ''' <summary>
        ''' e012 can be 0,1 or 2
        ''' isPerimeter is whether or not the edge is a perimeter as opposed to breakline
        ''' </summary>
        Public Sub SetEdge(e012 As Integer, isPerimeter As Boolean)
            ' Bits are only set and never cleared, so marking an edge both ways leaves both flags.
            ' Any e012 other than 0 or 1 is treated as edge 2 without throwing.
            If (e012 = 0) Then
                ' by marking the edge as either a perimeter or breakline we are saying we
                ' have at least checked it, regardless whether one of the edges had a stub.
                If (isPerimeter) Then
                    Flags = CByte(Flags Or 8)
                Else
                    Flags = CByte(Flags Or 1)
                End If
            ElseIf (e012 = 1) Then
                If (isPerimeter) Then
                    Flags = CByte(Flags Or 16)
                Else
                    Flags = CByte(Flags Or 2)
                End If
            Else
                If (isPerimeter) Then
                    Flags = CByte(Flags Or 32)
                Else
                    Flags = CByte(Flags Or 4)
                End If
            End If
        End Sub

        Public Function IsAnyEdgePerimOrBreakline() As Boolean
            ' 63 covers the six edge bits but not the delete bit.
            Return (Flags And 63) <> 0
        End Function
        Public Function IsEdge0Breakline() As Boolean
            Return (Flags And 1) <> 0
        End Function
        Public Function IsEdge1Breakline() As Boolean
            Return (Flags And 2) <> 0
        End Function
        Public Function IsEdge2Breakline() As Boolean
            Return (Flags And 4) <> 0
        End Function
        Public Function IsEdge0Perimeter() As Boolean
            Return (Flags And 8) <> 0
        End Function
        Public Function IsEdge1Perimeter() As Boolean
            Return (Flags And 16) <> 0
        End Function
        Public Function IsEdge2Perimeter() As Boolean
            Return (Flags And 32) <> 0
        End Function

        ''' <summary>
        ''' Returns -1 and leaves isEdgeBLorPerim unchanged when aroundPointIdx is not a vertex of
        ''' this triangle. The flag reports the edge with the same index as the returned neighbour.
        ''' </summary>
        Public Function GetCWTriangle(aroundPointIdx As Integer, ByRef isEdgeBLorPerim As Boolean) As Integer
            If (p0 = aroundPointIdx) Then
                isEdgeBLorPerim = IsEdge0Breakline() OrElse IsEdge0Perimeter()
                Return at0
            ElseIf (p1 = aroundPointIdx) Then
                isEdgeBLorPerim = IsEdge1Breakline() OrElse IsEdge1Perimeter()
                Return at1
            ElseIf (p2 = aroundPointIdx) Then
                isEdgeBLorPerim = IsEdge2Breakline() OrElse IsEdge2Perimeter()
                Return at2
            Else
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Pairs p0 with edge and neighbour 2, p1 with 0, and p2 with 1, one step off from
        ''' GetCWTriangle. Returns -1 when the point is not a vertex.
        ''' </summary>
        Public Function GetCCWTriangle(aroundPointIdx As Integer, ByRef isEdgeBLorPerim As Boolean) As Integer
            If (p0 = aroundPointIdx) Then
                isEdgeBLorPerim = IsEdge2Breakline() OrElse IsEdge2Perimeter()
                Return at2
            ElseIf (p1 = aroundPointIdx) Then
                isEdgeBLorPerim = IsEdge0Breakline() OrElse IsEdge0Perimeter()
                Return at0
            ElseIf (p2 = aroundPointIdx) Then
                isEdgeBLorPerim = IsEdge1Breakline() OrElse IsEdge1Perimeter()
                Return at1
            Else
                Return -1
            End If
        End Function

        ' Computes the circumcircle of the triangle.
        Public Function CircumCircleCompute(pts As List(Of PointM)) As CircleM
            ' p0, p1 and p2 index into pts, so they must be valid positions in that list.
            Dim circle As New CircleM
            circle.Compute(pts(p0), pts(p1), pts(p2))
            Return circle
        End Function
        Public Shared Function CircumCircleCompute(p0 As PointM, p1 As PointM, p2 As PointM) As CircleM
            Dim circle As New CircleM
            circle.Compute(p0, p1, p2)
            Return circle
        End Function

    End Class
End Namespace
