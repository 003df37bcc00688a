' Mesh mapping used when there is no terrain; it keeps a FlatCellMap per cell beside the base
' class's face and facepoint lists, and UniqueCells returns the cell indices in list order.
Namespace Mapping
''' <summary>
''' Used when there is no terrain
''' </summary>
<Runtime.InteropServices.ComVisible(False)> _
Public Class FlatMeshMap
  Inherits MeshMap

  Public Cells As List(Of FlatCellMap)

  Public Sub New(meshIdx As Integer, cellList As List(Of FlatCellMap), uniqueFaces As List(Of Integer), uniqueFacepoints As List(Of Integer))
    MyBase.New(meshIdx, uniqueFaces, uniqueFacepoints)
    Me.Cells = cellList
  End Sub

  Public Overrides Function UniqueCells() As List(Of Integer)
    Return (From cell In Cells
                    Select cell.Index).ToList
  End Function


End Class
End Namespace
