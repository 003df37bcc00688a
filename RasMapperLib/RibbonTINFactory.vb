''' <summary>
''' Triangulates the strip between each adjacent pair of point strings in a list into a development
''' TIN. The points of every ribbon are appended in order to the shared point list, dropping any
''' point within the tolerance of the previous kept point. Each pair of ribbons is then stitched by
''' walking both at once and always adding the triangle whose new diagonal is the shorter one.
''' </summary>
Public Class RibbonTINFactory
  Inherits TINFactory
  ''' <summary>
  ''' Create a ribbon TIN
  ''' </summary>
  ''' <param name="ribbons">A list of two point M instances.</param>
  ''' <param name="nearPointTolerance"></param>
  ''' <returns></returns>
  Public Shared Function CreateTIN( ribbons As List(Of IPoints), nearPointTolerance As Double) As DevelopmentTin
    ' A new instance per call starts with empty point and triangle lists.
    Dim rtf As New RibbonTINFactory(nearPointTolerance)
    Return rtf.CreateTIN(ribbons)
  End Function
  Private Sub New(nearPointTolerance As Double)
    MyBase.New(nearPointTolerance)

  End Sub
  Private Function CreateTIN(ribbons As List(Of IPoints)) As DevelopmentTin
    ' A null list, or one with fewer than two ribbons, returns Nothing.
    If Not ribbons Is Nothing AndAlso ribbons.Count >= 2 Then
      Dim ribbonStartPntIndex As New List(Of Integer)
      Dim ribbonPntCount As New List(Of Integer)
      ' Each entry must convert to PointMs, or the loop throws.
      For Each ro As PointMs In ribbons
        ribbonStartPntIndex.Add(_points.Count)
        Dim cnt As Integer = 0
        For i = 0 To ro.Count - 1
          If i = 0 Then
            _points.Add(ro(i))
            cnt += 1
          ElseIf Not _points.Last.CloseTo(ro(i), _tolerance) Then
            _points.Add(ro(i))
            cnt += 1
          End If
        Next
        ribbonPntCount.Add(cnt)
      Next
      For i = 0 To ribbons.Count - 2
        Dim cntF As Integer = ribbonPntCount(i)
        Dim cntS As Integer = ribbonPntCount(i + 1)
        Dim startIndexF As Integer = ribbonStartPntIndex(i)
        Dim fPoint As Integer = startIndexF
        Dim startIndexS As Integer = ribbonStartPntIndex(i + 1)
        Dim sPoint As Integer = startIndexS
        ' Runs until both cursors sit on their ribbon's last point, so a pair of ribbons with 3
        ' and 4 kept points gets 2 + 3 = 5 triangles.
        While fPoint - startIndexF <> cntF - 1 OrElse
              sPoint - startIndexS <> cntS - 1
          Dim fPointNext As Integer = fPoint + 1
          Dim sPointNext As Integer = sPoint + 1
          ' Once one ribbon is used up, the remaining triangles fan from its last point along the
          ' other ribbon.
          If fPointNext - startIndexF >= cntF Then
            AddTriangle(fPoint, sPoint, sPointNext, -1, -1, -1)
            sPoint += 1
          ElseIf sPointNext - startIndexS >= cntS Then
            AddTriangle(fPoint, sPoint, fPointNext, -1, -1, -1)
            fPoint += 1
          Else
            ' Compares the two candidate diagonals and adds the triangle that uses the shorter
            ' one. Neighbour indexes are left at -1, so no adjacency is recorded.
            Dim fWidth As Double = _points(fPoint).DistanceTo(_points(sPointNext))
            Dim sWidth As Double = _points(sPoint).DistanceTo(_points(fPointNext))
            If fWidth > sWidth Then
              AddTriangle(fPoint, sPoint, fPointNext, -1, -1, -1)
              fPoint += 1
            Else
              AddTriangle(fPoint, sPoint, sPointNext, -1, -1, -1)
              sPoint += 1
            End If
          End If
        End While
      Next
      Return New DevelopmentTin(_triangles, _points)
    End If
    Return Nothing
  End Function
End Class
