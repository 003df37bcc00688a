Namespace Mapping
''' <summary>
''' Used when the cells of a mesh are painted with a sloping surface: every mapped point carries
''' weights for the facepoints (and faces) of its cell.
''' </summary>
<Runtime.InteropServices.ComVisible(False)>
Public Class SlopingMeshMap
  Inherits MeshMap

  Public Cells As List(Of SlopingCellMap)

  Public Sub New(meshIdx As Integer, cellList As List(Of SlopingCellMap), uniqueFaces As List(Of Integer), uniqueFacepoints As List(Of Integer))
    MyBase.New(meshIdx, uniqueFaces, uniqueFacepoints)
    Me.Cells = cellList
  End Sub

  ''' <summary>
  ''' Returns each entry's Index in list order, as FlatMeshMap does.
  ''' </summary>
  Public Overrides Function UniqueCells() As List(Of Integer)
    Return (From cell In Cells
            Select cell.Index).ToList
  End Function

End Class

''' <summary>
''' The mapped points of one mesh cell, each with its interpolation weights.
''' </summary>
<DebuggerDisplay("Cell {Index}: {MapPoints.Count} points"), Runtime.InteropServices.ComVisible(False)>
Public Class SlopingCellMap

  Public Index As Integer
  Public MapPoints As List(Of SlopingCellPoint)

  Public Sub New(c As Integer, points As List(Of SlopingCellPoint))
    Me.Index = c
    Me.MapPoints = points
  End Sub

End Class

''' <summary>
''' One mapped point (pixel index) inside a sloping cell. FPPrevWeights has one weight per cell
''' facepoint, in the order of mesh.CellFacePoints (the facepoint before each face). VelocityWeights
''' has twice as many: the facepoint weights first, then one weight per cell face, in face order.
''' </summary>
<DebuggerDisplay("Point {Index}"), Runtime.InteropServices.ComVisible(False)>
Public Class SlopingCellPoint

  Public Index As Integer
  Public FPPrevWeights As Single()
  Public VelocityWeights As Single()

  Public Sub New(pxIdx As Integer, fpWeights As Single(), velWeights As Single())
    Index = pxIdx
    FPPrevWeights = fpWeights
    VelocityWeights = velWeights
  End Sub

End Class
End Namespace
