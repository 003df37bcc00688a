' A compact TIN triangle record. It holds three vertex indices, three neighbor triangle indices
' (one across each edge) and a byte of edge flags. Helpers find an edge or neighbor from a vertex
' pair, order the vertices by a value, build plane coefficients from the points of a Tin, and read
' or write whole triangle arrays as a flat stream of integers. Edge e runs from EdgePoint0(e) to
' EdgePoint1(e): edge 0 is p0 to p1, edge 1 is p1 to p2, and edge 2 is p2 to p0.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports Utility.Systems


Namespace TinHelpers

    ''' <summary>
    ''' Bit flags for TriangleStruct.EdgeType. Each edge has one breakline bit and one perimeter
    ''' bit. AnyPerimOrBreak equals 63 and combines all six edge bits, but it excludes Deleted (64).
    ''' </summary>
    Public Enum TriangleFlags As Byte
        E0Break = 1
        E1Break = 2
        E2Break = 4
        E0Perim = 8
        E1Perim = 16
        E2Perim = 32
        Deleted = 64
        AnyPerimOrBreak = E0Break Or E1Break Or E2Break Or E0Perim Or E1Perim Or E2Perim
    End Enum

    Public Structure InsertionHolePointTriangles
        Dim triangleLeft As Integer
        Dim triangleRight As Integer
    End Structure

    Public Structure TriangleStruct

        ''' <summary>
        ''' The p fields are indices of points in the owning Tin.
        ''' </summary>
        Public p0 As Integer
        Public p1 As Integer
        Public p2 As Integer
        ''' <summary>
        ''' at0, at1 and at2 hold the index of the triangle across edges 0, 1 and 2. A value of -1
        ''' (or any negative value) means there is no neighbor.
        ''' </summary>
        Public at0 As Integer
        Public at1 As Integer
        Public at2 As Integer
        ''' <summary>
        ''' A bit mask laid out like TriangleFlags, and read by the IsEdge functions below.
        ''' </summary>
        Public EdgeType As Byte


        ''' <summary>
        ''' Setting new vertices also clears all three neighbors to -1, so adjacency must be
        ''' re-linked afterward. EdgeType is not touched.
        ''' </summary>
        Public Sub AssignPoints(pt0 As Integer, pt1 As Integer, pt2 As Integer)
            Me.p0 = pt0
            Me.p1 = pt1
            Me.p2 = pt2
            Me.at0 = -1
            Me.at1 = -1
            Me.at2 = -1
        End Sub

        ''' <summary>
        ''' Vertex order does not matter. Any pair that is neither edge 0 nor edge 1 returns 2, even
        ''' when it is not in this triangle, so callers must pass two of its vertices.
        ''' </summary>
        Public Function GetEdge(pt0 As Integer, pt1 As Integer) As Integer
            If (pt0 = p0 And pt1 = p1) OrElse (pt0 = p1 And pt1 = p0) Then
                Return 0
            ElseIf (pt0 = p1 And pt1 = p2) OrElse (pt0 = p2 And pt1 = p1) Then
                Return 1
            Else
                Return 2
            End If
        End Function

        ''' <summary>
        ''' Any edge number other than 0 or 1 is treated as edge 2.
        ''' </summary>
        Public Function EdgePoint0(e012 As Integer) As Integer
            If e012 = 0 Then
                Return p0
            ElseIf e012 = 1 Then
                Return p1
            Else
                Return p2
            End If
        End Function

        Public Function EdgePoint1(e012 As Integer) As Integer
            If e012 = 0 Then
                Return p1
            ElseIf e012 = 1 Then
                Return p2
            Else
                Return p0
            End If
        End Function

        ''' <summary>
        ''' Any value other than 0 or 1, including a negative one, returns p2.
        ''' </summary>
        Public Function Point(p012 As Integer) As Integer
            If p012 = 0 Then
                Return p0
            ElseIf p012 = 1 Then
                Return p1
            Else
                Return p2
            End If
        End Function

        ''' <summary>
        ''' Returns the first vertex that matches neither argument. The result is only the opposite
        ''' vertex when both arguments are vertices of this triangle.
        ''' </summary>
        Public Function ThirdPoint(firstPoint As Integer, secondPoint As Integer) As Integer
            If p0 <> firstPoint AndAlso p0 <> secondPoint Then
                Return p0
            ElseIf p1 <> firstPoint AndAlso p1 <> secondPoint Then
                Return p1
            Else
                Return p2
            End If
        End Function

        ''' <summary>
        ''' v0, v1 and v2 are the values at p0, p1 and p2, and the outputs are point indices, not
        ''' values. For example, v0=5, v1=2 and v2=8 give min=p1, mid=p0, max=p2. With ties, the
        ''' first matching branch wins: v0=v1=1 and v2=0 give min=p2, mid=p0, max=p1. NaN makes
        ''' every comparison false, so the result falls to min=p2, mid=p1, max=p0.
        ''' </summary>
        Public Sub MinMidMaxV(v0 As Double,
                              v1 As Double,
                              v2 As Double,
                          ByRef min As Integer,
                          ByRef mid As Integer,
                          ByRef max As Integer)
            If v0 <= v1 AndAlso v1 <= v2 Then
                min = p0 : mid = p1 : max = p2
            ElseIf v0 <= v2 AndAlso v2 <= v1 Then
                min = p0 : mid = p2 : max = p1
            ElseIf v1 <= v0 AndAlso v0 <= v2 Then
                min = p1 : mid = p0 : max = p2
            ElseIf v1 <= v2 AndAlso v2 <= v0 Then
                min = p1 : mid = p2 : max = p0
            ElseIf v2 <= v0 AndAlso v0 <= v1 Then
                min = p2 : mid = p0 : max = p1
            Else
                min = p2 : mid = p1 : max = p0
            End If
        End Sub

        ''' <summary>
        ''' This is the default property, so t(e) on a TriangleStruct reads it directly. Edge
        ''' numbers other than 0 or 1 check at2.
        ''' </summary>
        Default Public ReadOnly Property AdjacentTriangleExists(e012 As Integer) As Boolean
            Get
                If e012 = 0 Then
                    Return at0 >= 0
                ElseIf e012 = 1 Then
                    Return at1 >= 0
                Else
                    Return at2 >= 0
                End If
            End Get
        End Property


        Public ReadOnly Property AdjacentTriangle(e012 As Integer) As Integer
            Get
                If e012 = 0 Then
                    Return at0
                ElseIf e012 = 1 Then
                    Return at1
                Else
                    Return at2
                End If
            End Get
        End Property

        ''' <summary>
        ''' Uses the same order-free edge matching as GetEdge. Any unmatched pair, on both get and
        ''' set, falls through to at2.
        ''' </summary>
        Public Property AdjacentTriangle(firstpoint As Integer, secondPoint As Integer) As Integer
            Get
                If (p0 = firstpoint And p1 = secondPoint) OrElse (p1 = firstpoint And p0 = secondPoint) Then
                    Return at0
                ElseIf (p1 = firstpoint And p2 = secondPoint) OrElse (p2 = firstpoint And p1 = secondPoint) Then
                    Return at1
                Else
                    Return at2
                End If
            End Get
            Set(value As Integer)
                If (p0 = firstpoint And p1 = secondPoint) OrElse (p1 = firstpoint And p0 = secondPoint) Then
                    at0 = value
                ElseIf (p1 = firstpoint And p2 = secondPoint) OrElse (p2 = firstpoint And p1 = secondPoint) Then
                    at1 = value
                Else
                    at2 = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The cross product of the two edge vectors from pt0 gives the normal (A, B, C), and D
        ''' makes pt0 satisfy Ax+By+Cz+D=0. For example, with pt0=(0,0,0), pt1=(1,0,1) and
        ''' pt2=(0,1,2), the coefficients are A=-1, B=-2, C=1, D=0, that is z=x+2y. Reversing both
        ''' deltas leaves the cross product unchanged. Collinear points give A=B=C=0.
        ''' </summary>
        Public Function PlaneCoeffients(TIN As Tin) As PlaneM
            Dim pt0 = TIN.PointM(Me.p0), pt1 = TIN.PointM(Me.p1), pt2 = TIN.PointM(Me.p2)
            Dim d01 = pt0.Delta(pt1), d02 = pt0.Delta(pt2)
            Dim p As PlaneM
            p.A = d01.Y * d02.Z - d01.Z * d02.Y
            p.B = d01.Z * d02.X - d01.X * d02.Z
            p.C = d01.X * d02.Y - d01.Y * d02.X
            p.D = -p.A * pt0.X - p.B * pt0.Y - p.C * pt0.Z
            ' The M plane repeats the same cross product with M in place of Z, so its M
            ' coefficient G equals C. It is only filled when pt0 has an M value; otherwise E
            ' through H are left unset.
            If Not Double.IsNaN(pt0.M) Then
                p.E = d01.Y * d02.M - d01.M * d02.Y
                p.F = d01.M * d02.X - d01.X * d02.M
                p.G = p.C
                p.H = -p.E * pt0.X - p.F * pt0.Y - p.G * pt0.M
            End If
            Return p
        End Function

        Public Function IsEdge0Breakline() As Boolean
            Return (EdgeType And &H1) > 0
        End Function

        Public Function IsEdge1Breakline() As Boolean
            Return (EdgeType And &H2) > 0
        End Function

        Public Function IsEdge2Breakline() As Boolean
            Return (EdgeType And &H4) > 0
        End Function

        Public Function IsEdge0Perimeter() As Boolean
            Return (EdgeType And &H8) > 0
        End Function

        Public Function IsEdge1Perimeter() As Boolean
            Return (EdgeType And &H10) > 0
        End Function

        Public Function IsEdge2Perimeter() As Boolean
            Return (EdgeType And &H20) > 0
        End Function

        ''' <summary>
        ''' Writes seven integers per triangle, in the order p0, p1, p2, at0, at1, at2, EdgeType, as
        ''' one array. The reader below must use the same layout. An empty list produces a
        ''' zero-length array.
        ''' </summary>
        Public Shared Sub Stream(bw As BinaryWriter, tris As IList(Of TriangleStruct))
            Dim myints(tris.Count * 7 - 1) As Integer
            For tri = 0 To tris.Count - 1
                Dim t = tris(tri)
                myints(tri * 7) = t.p0
                myints(tri * 7 + 1) = t.p1
                myints(tri * 7 + 2) = t.p2
                myints(tri * 7 + 3) = t.at0
                myints(tri * 7 + 4) = t.at1
                myints(tri * 7 + 5) = t.at2
                myints(tri * 7 + 6) = CInt(t.EdgeType)
            Next tri
            Pipe.WriteArray(bw, myints)
        End Sub

        ''' <summary>
        ''' Splits the flat array back into groups of seven, so 14 integers give 2 triangles.
        ''' EdgeType goes back through CByte, so values from 0 to 255 round-trip exactly.
        ''' </summary>
        Public Shared Function Stream(br As BinaryReader) As TriangleStruct()
            Dim myints = Pipe.ReadArray(Of Integer)(br)
            If myints.Count = 0 Then Return New TriangleStruct() {}
            Dim tris(CInt(myints.Count / 7) - 1) As TriangleStruct
            For tri = 0 To tris.Count - 1
                Dim t As TriangleStruct
                t.p0 = myints(tri * 7)
                t.p1 = myints(tri * 7 + 1)
                t.p2 = myints(tri * 7 + 2)
                t.at0 = myints(tri * 7 + 3)
                t.at1 = myints(tri * 7 + 4)
                t.at2 = myints(tri * 7 + 5)
                t.EdgeType = CByte(myints(tri * 7 + 6))
                tris(tri) = t
            Next
            Return tris
        End Function

    End Structure


End Namespace
