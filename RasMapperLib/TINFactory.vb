' Holds the shared state of triangulation builders: a point list, a triangle list and a stack of
' free triangle slots. Each triangle stores three point indexes, and for each edge e, which runs
' from vertex e to the next vertex, it stores in at_e the index of the triangle across that edge,
' or -1 for none. Subclasses append points and call AddTriangle, and point lookups walk from
' triangle to triangle by edge adjacency, starting where the previous lookup ended. Edge helpers
' convert between edge numbers 0–2, their end points and their neighbours, and the export methods
' turn the current points and triangles into feature layers.
Imports RasMapperLib.TinHelpers

Public MustInherit Class TINFactory
  ''' <summary>
  ''' Distance under which two points count as the same.
  ''' </summary>
  Protected _tolerance As Double
  Protected _points As New PointMs
  Protected _triangles As List(Of DevelopmentTriangle)
  ''' <summary>
  ''' Triangle indexes whose slots AddTriangle may overwrite.
  ''' </summary>
  Protected _deletedTrianglesStack As Stack(Of Integer)

  Protected Sub New(nearPointTolerance As Double)
    _tolerance = nearPointTolerance
    _triangles = New List(Of DevelopmentTriangle)
    _deletedTrianglesStack = New Stack(Of Integer)
  End Sub
  ''' <summary>
  ''' Returns False at the first triangle whose three vertices share an X or share a Y, that has no
  ''' neighbour at all, whose neighbour does not list it back, or that names the same neighbour
  ''' twice. Two -1 entries are not compared with each other.
  ''' </summary>
  Protected Shared Function Validate( points As PointMs,
                                      triangles As List(Of DevelopmentTriangle)) As Boolean
    For i = 0 To triangles.Count - 1
      Dim t As DevelopmentTriangle = triangles(i)
      If points(t.p0).X = points(t.p1).X AndAlso
         points(t.p0).X = points(t.p2).X Then
        Return False
      End If
      If points(t.p0).Y = points(t.p1).Y AndAlso
         points(t.p0).Y = points(t.p2).Y Then
        Return False
      End If
      If t.at0 = -1 AndAlso t.at1 = -1 AndAlso t.at2 = -1 Then
        Return False
      End If
      If t.at0 <> -1 Then
        Dim tn As DevelopmentTriangle = triangles(t.at0)
        If tn.at0 <> i AndAlso tn.at1 <> i AndAlso tn.at2 <> i Then
          Return False
        End If
        If t.at0 = t.at1 OrElse
           t.at0 = t.at2 Then
          Return False
        End If
      End If
      If t.at1 <> -1 Then
        Dim tn As DevelopmentTriangle = triangles(t.at1)
        If tn.at0 <> i AndAlso tn.at1 <> i AndAlso tn.at2 <> i Then
          Return False
        End If
        If t.at1 = t.at0 OrElse
           t.at1 = t.at2 Then
          Return False
        End If
      End If
      If t.at2 <> -1 Then
        Dim tn As DevelopmentTriangle = triangles(t.at2)
        If tn.at0 <> i AndAlso tn.at1 <> i AndAlso tn.at2 <> i Then
          Return False
        End If
        If t.at2 = t.at0 OrElse
           t.at2 = t.at1 Then
          Return False
        End If
      End If
    Next
    Return True
  End Function
  ''' <summary>
  ''' Reuses the most recently freed slot if there is one, otherwise appends, and returns the index
  ''' the triangle now occupies.
  ''' </summary>
  Protected Function AddTriangle( p0 As Integer,
                                  p1 As Integer,
                                  p2 As Integer,
                                  at0 As Integer,
                                  at1 As Integer,
                                  at2 As Integer) As Integer
    Dim t As New DevelopmentTriangle(p0, p1, p2, at0, at1, at2)

    If _deletedTrianglesStack.Count <> 0 Then
      AddTriangle = _deletedTrianglesStack.Pop
      _triangles(AddTriangle) = t
    Else
      AddTriangle = _triangles.Count
      _triangles.Add(t)
    End If
  End Function
  ''' <summary>
  ''' p is set only when the point lies within tolerance of one of the triangle's vertices, and it
  ''' is then the nearest vertex; otherwise p is -1.
  ''' </summary>
  Protected Sub FindTriangleAndPointIndexes( point As PointM, ByRef t As Integer,
                                             ByRef p As Integer)
    t = FindTriangleContainingPoint(point)
    If t = -1 Then
      p = -1
    Else
      Dim tri As DevelopmentTriangle = _triangles(t)
      If point.CloseTo(_points(tri.p0), _tolerance) OrElse
         point.CloseTo(_points(tri.p1), _tolerance) OrElse
         point.CloseTo(_points(tri.p2), _tolerance) Then
        p = ClosestPoint(point, tri.p0, tri.p1, tri.p2)
      Else
        p = -1
      End If
    End If
  End Sub
  ''' <summary>
  ''' Unlike the method above, p is always the nearest vertex of the found triangle.
  ''' </summary>
  Protected Sub FindTriangleAndNearestPointIndex( point As PointM, ByRef t As Integer,
                                             ByRef p As Integer)
    t = FindTriangleContainingPoint(point)
    If t = -1 Then
      p = -1
    Else
      Dim tri As DevelopmentTriangle = _triangles(t)
      p = ClosestPoint(point, tri.p0, tri.p1, tri.p2)
    End If
  End Sub
  ''' <summary>
  ''' A point counts as inside when it lies left of or on every directed edge, as for
  ''' counterclockwise triangles; otherwise the walk crosses the edge with the most negative cross
  ''' product. Returns -1 when the walk steps off the mesh or has taken as many steps as there are
  ''' triangles.
  ''' </summary>
  Public Function FindTriangleContainingPoint( point As PointM) As Integer

    ' hack to reduce array size... It was a pain to remove the 
    ' sizes from the arrays.
    Const p0 As Integer = 0
    Const p1 As Integer = 1
    Const p2 As Integer = 2
    Const c0 As Integer = 0
    Const C1 As Integer = 1
    Const c2 As Integer = 2
    ' Static, so each instance keeps it between calls and each lookup starts at the last visited
    ' triangle. It is reset to 0 after a failed walk left it at -1, or when it lies past the end
    ' of the list.
    Static lastT As Integer
    If lastT < 0 Then lastT = 0
    If lastT > _triangles.Count - 1 Then lastT = 0
    Dim iterationCount As Integer = 0
    Dim lastNextTrianglePassed As Integer = -1
    Dim nextTriangle As Integer = -1
    Static crosses(2) As Double
    While True
      Dim tri As DevelopmentTriangle = _triangles(lastT)
      crosses(c0) = CrossProduct(_points(tri.p0), _points(tri.p1), point)
      crosses(C1) = CrossProduct(_points(tri.p1), _points(tri.p2), point)
      crosses(c2) = CrossProduct(_points(tri.p2), _points(tri.p0), point)
      Dim i As Integer = Utilities.Math.Min3Index(crosses(c0), crosses(C1), crosses(c2))
      If crosses(i) >= 0 Then
        Return lastT
      Else
        If i = c0 Then
          nextTriangle = tri.at0
        ElseIf i = C1 Then
          nextTriangle = tri.at1
        Else
          nextTriangle = tri.at2
        End If
        ' Stepping straight back to the triangle just left means the walk is oscillating, so the
        ' current triangle is returned.
        If nextTriangle <> -1 AndAlso lastNextTrianglePassed = nextTriangle Then
          'There is a problem with the tin structure somehow
          Return lastT
        End If
        lastNextTrianglePassed = lastT
        lastT = nextTriangle

        iterationCount += 1
        If lastT = -1 OrElse iterationCount = _triangles.Count Then
          Return -1
        End If
      End If
    End While
    Return -1
  End Function
  ''' <summary>
  ''' Performs the same walk without the oscillation check and prints each step to the debug output.
  ''' </summary>
  Public Function FindTriangleContainingPoint2( point As PointM) As Integer

    ' hack to reduce array size... It was a pain to remove the 
    ' sizes from the arrays.
    Const p0 As Integer = 0
    Const p1 As Integer = 1
    Const p2 As Integer = 2
    Const c0 As Integer = 0
    Const C1 As Integer = 1
    Const c2 As Integer = 2
    Static index As Integer
    If index < 0 Then index = 0
    If index > _triangles.Count - 1 Then index = 0
    Dim iterationCount As Integer = 0
    Static crosses(2) As Double
    While True
      Dim tri As DevelopmentTriangle = _triangles(index)
      crosses(c0) = CrossProduct(_points(tri.p0), _points(tri.p1), point)
      crosses(C1) = CrossProduct(_points(tri.p1), _points(tri.p2), point)
      crosses(c2) = CrossProduct(_points(tri.p2), _points(tri.p0), point)
      Dim i As Integer = Utilities.Math.Min3Index(crosses(c0), crosses(C1), crosses(c2))

      Debug.Print("crosses[" & i & "] = " & crosses(i))
      Debug.Print("   index: " & index)
      If crosses(i) >= 0 Then
        Return index
      Else

        If i = c0 Then
          index = tri.at0
        ElseIf i = C1 Then
          index = tri.at1
        Else
          index = tri.at2
        End If


        iterationCount += 1
        If index = -1 OrElse iterationCount = _triangles.Count Then
          Return -1
        End If
      End If
    End While
    Return -1
  End Function
  ''' <summary>
  ''' Twice the signed area of triangle a, b, c, positive when c lies left of a→b; e.g. a (0,0), b
  ''' (1,0) and c (0,1) give 1.
  ''' </summary>
  Protected Function CrossProduct( a As PointM, b As PointM, c As PointM) As Double
    Return (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X)
  End Function
  ''' <summary>
  ''' PointM is a structure, so the point is copied, changed and written back, taking only the Z and
  ''' M values that point actually has.
  ''' </summary>
  Protected Sub UpdatePointZM( p As Integer, point As PointM)
    If point.HasZ Then
      Dim temp As PointM = _points(p)
      temp.Z = point.Z
      _points(p) = temp
    End If
    If point.HasM Then
      Dim temp As PointM = _points(p)
      temp.M = point.M
      _points(p) = temp
    End If
  End Sub
  ''' <summary>
  ''' pA and pB are expected to form an edge of t, in either direction; SetEdge is called for that
  ''' edge on t and on the triangle across it.
  ''' </summary>
  Protected Sub SetEdgeType( t As Integer, pA As Integer,
                             pB As Integer, isPerimeter As Boolean)

    Dim tri As DevelopmentTriangle = _triangles(t)
    Dim ot As Integer


    If ((tri.p0 = pA AndAlso tri.p1 = pB)) OrElse
       ((tri.p0 = pB AndAlso tri.p1 = pA)) Then
      tri.SetEdge(0, isPerimeter)
      ot = tri.at0
    ElseIf ((tri.p1 = pA AndAlso tri.p2 = pB)) OrElse
           ((tri.p1 = pB AndAlso tri.p2 = pA)) Then
      tri.SetEdge(1, isPerimeter)
      ot = tri.at1
    ElseIf ((tri.p2 = pA AndAlso tri.p0 = pB)) OrElse
          ((tri.p2 = pB AndAlso tri.p0 = pA)) Then
      tri.SetEdge(2, isPerimeter)
      ot = tri.at2
    End If

    If ot <> -1 Then
      tri = _triangles(ot)

      If ((tri.p0 = pA AndAlso tri.p1 = pB)) OrElse
         ((tri.p0 = pB AndAlso tri.p1 = pA)) Then
        tri.SetEdge(0, isPerimeter)
      ElseIf ((tri.p1 = pA AndAlso tri.p2 = pB)) OrElse
             ((tri.p1 = pB AndAlso tri.p2 = pA)) Then
        tri.SetEdge(1, isPerimeter)
      ElseIf ((tri.p2 = pA AndAlso tri.p0 = pB)) OrElse
             ((tri.p2 = pB AndAlso tri.p0 = pA)) Then
        tri.SetEdge(2, isPerimeter)
      End If
    End If
  End Sub
  ''' <summary>
  ''' Ties go to the later vertex; e.g. equal d0 and d1 lead to comparing d1 with d2, and equal d1
  ''' and d2 give p2.
  ''' </summary>
  Private Function ClosestPoint(point As PointM, p0 As Integer, p1 As Integer, p2 As Integer) As Integer
    Dim d0 As Double = point.DistanceTo(_points(p0))
    Dim d1 As Double = point.DistanceTo(_points(p1))
    Dim d2 As Double = point.DistanceTo(_points(p2))
    If d0 < d1 Then
      If d0 < d2 Then
        Return p0
      Else
        Return p2
      End If
    Else
      If d1 < d2 Then
        Return p1
      Else
        Return p2
      End If
    End If
  End Function
  ''' <summary>
  ''' Edge e runs from vertex e to vertex (e+1) mod 3: 0 is p0→p1, 1 is p1→p2 and 2 is p2→p0, and
  ''' any other value throws.
  ''' </summary>
  Protected Function Edge(t As Integer, e012 As Integer) As SegmentM
    If e012 = 0 Then
      Return New SegmentM(_points(_triangles(t).p0), _points(_triangles(t).p1))
    ElseIf e012 = 1 Then
      Return New SegmentM(_points(_triangles(t).p1), _points(_triangles(t).p2))
    ElseIf e012 = 2 Then
      Return New SegmentM(_points(_triangles(t).p2), _points(_triangles(t).p0))
    End If
    Throw New ArgumentOutOfRangeException()
  End Function
  Protected Function EdgeFirstPoint(t As Integer, e012 As Integer) As Integer
    If e012 = 0 Then
      Return _triangles(t).p0
    ElseIf e012 = 1 Then
      Return _triangles(t).p1
    ElseIf e012 = 2 Then
      Return _triangles(t).p2
    End If
    Throw New ArgumentOutOfRangeException()
  End Function
  Protected Function EdgeLastPoint(t As Integer, e012 As Integer) As Integer
    If e012 = 0 Then
      Return _triangles(t).p1
    ElseIf e012 = 1 Then
      Return _triangles(t).p2
    ElseIf e012 = 2 Then
      Return _triangles(t).p0
    End If
    Throw New ArgumentOutOfRangeException()
  End Function
  ''' <summary>
  ''' Cyclic previous and next edge numbers, so 0 comes after 2.
  ''' </summary>
  Protected Function e012Before(e012 As Integer) As Integer
    If e012 = 0 Then
      Return 2
    ElseIf e012 = 1 Then
      Return 0
    ElseIf e012 = 2 Then
      Return 1
    End If
    Throw New ArgumentOutOfRangeException()
  End Function
  Protected Function e012After(e012 As Integer) As Integer
    If e012 = 0 Then
      Return 1
    ElseIf e012 = 1 Then
      Return 2
    ElseIf e012 = 2 Then
      Return 0
    End If
    Throw New ArgumentOutOfRangeException()
  End Function
  Protected Function AdjacentTriangle(t As Integer, e012 As Integer) As Integer
    If e012 = 0 Then
      Return _triangles(t).at0
    ElseIf e012 = 1 Then
      Return _triangles(t).at1
    ElseIf e012 = 2 Then
      Return _triangles(t).at2
    End If
    Throw New ArgumentOutOfRangeException()
  End Function
  ''' <summary>
  ''' Writes every point with its list index as the ID attribute.
  ''' </summary>
  Protected Sub DebugExportShapefile( filename As String)
    Dim pFL As New PointFeatureLayer("pts")
    pFL.AddAttributeColumn("ID", GetType(Integer), Nothing, DataColumnViewState.FreeRange)
    For i = 0 To _points.Count - 1
      Dim pnt = pFL.AddFeature(New Point(_points(i)))
      pnt("ID") = i
    Next
    pFL.SourceFilename = filename
    pFL.Save()
  End Sub

  Public Function ExportToComputedPointLayer(layername As String) As FeatureLayer
    Dim pts As PointFeatureLayer = New PointFeatureLayer(layername)
    For i = 0 To _points.Count - 1
      Dim pnt = pts.AddFeature(New Point(_points(i)))
    Next
    Return pts
  End Function

  ''' <summary>
  ''' Each triangle becomes a closed polyline p0, p1, p2, p0.
  ''' </summary>
  Public Function ExportToComputedTriLayer(layername As String) As FeatureLayer
    Dim lineLayer As PolylineFeatureLayer = New PolylineFeatureLayer(layername)
    For i = 0 To _triangles.Count - 1
      Dim ps As New PointMs
      Dim p0 As PointM = _points(_triangles(i).p0)
      Dim p1 As PointM = _points(_triangles(i).p1)
      Dim p2 As PointM = _points(_triangles(i).p2)
      ps.Add(p0)
      ps.Add(p1)
      ps.Add(p2)
      ps.Add(p0)
      lineLayer.AddFeature(New Polyline(ps))
    Next
    Return lineLayer
  End Function
End Class
