Namespace Mapping
''' <summary>
''' Used when there is no terrain, and we won't do facepoints at all
''' </summary>
<DebuggerDisplay("Cell {Index}: {MapPoints.Count} points"), Runtime.InteropServices.ComVisible(False)> _
Public Class FlatCellMap

  Public Index As Integer
  ''' <summary>
  ''' The constructor replaces this list with the one passed in, stored by reference.
  ''' </summary>
  Public MapPoints As New List(Of Integer)

  Public Sub New(c As Integer, points As List(Of Integer))
    Me.Index = c
    Me.MapPoints = points
  End Sub

End Class
End Namespace
