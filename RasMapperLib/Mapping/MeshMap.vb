' Abstract base for a mesh's map data: it holds the mesh index and the face and face-point index
' lists passed in, and leaves derived classes to supply the unique cell list through UniqueCells.
Namespace Mapping
Public MustInherit Class MeshMap

  Private _MeshIndex As Integer
  Private _UniqueFaces As List(Of Integer)
  Private _UniqueFacePoints As List(Of Integer)

  Public ReadOnly Property MeshIndex As Integer
    Get
      Return _MeshIndex
    End Get
  End Property
  Public ReadOnly Property UniqueFaces As List(Of Integer)
    Get
      Return _UniqueFaces
    End Get
  End Property
  Public ReadOnly Property UniqueFacePoints As List(Of Integer)
    Get
      Return _UniqueFacePoints
    End Get
  End Property

  Public Sub New(meshIdx As Integer, uniqueFaces As List(Of Integer), uniqueFacepoints As List(Of Integer))
    _MeshIndex = meshIdx
    ' The lists are stored as given, so later changes by the caller show through these properties.
    _UniqueFaces = uniqueFaces
    _UniqueFacePoints = uniqueFacepoints
  End Sub

  Public MustOverride Function UniqueCells() As List(Of Integer)

End Class
End Namespace
