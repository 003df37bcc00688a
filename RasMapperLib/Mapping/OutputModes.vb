' Defines a closed set of output modes as shared instances built by a private constructor. Each
' mode carries a short description, a long description and flags for dynamic versus stored, vector
' versus raster, point output and alternate terrain. LoadFromDescription maps a saved description
' string back to one of these instances, and the equality operators compare instances.
Namespace Mapping
Public Class OutputModes

  Private _description As String
  Private _longDescription As String
  Private _isDynamic As Boolean
  Private _isVector As Boolean
  Private _isPoint As Boolean
  Private _useAlternateTerrain As Boolean

  ''' <summary>
  ''' Constructor argument order is dynamic, description, long description, vector, alternate
  ''' terrain, point; e.g. DynamicPoint is dynamic, vector and point, while StoredPolygonBands is
  ''' vector but neither point nor alternate-terrain.
  ''' </summary>
  Public Shared ReadOnly DynamicSurface As New OutputModes(True, "Dynamic Surface", "Map results are generated on-the-fly for the current view.", False, False, False)
  Public Shared ReadOnly DynamicPoint As New OutputModes(True, "Dynamic Point", "Map results are generated on-the-fly at the specified input point locations.", True, False, True)
  Public Shared ReadOnly StoredDefaultTerrain As New OutputModes(False, "Stored Current Terrain", "Map results are computed using the associtated Terrain and stored to disk.", False, False, False)
  Public Shared ReadOnly StoredSpecifiedTerrain As New OutputModes(False, "Stored Specified Terrain", "Map results are computed using the specified Terrain and stored to disk.", False, True, False)
  Public Shared ReadOnly StoredPoint As New OutputModes(False, "Stored Point", "Map results are computed at the specified input point locations and stored to disk.", True, False, True)
  Public Shared ReadOnly StoredPolygonSpecifiedDepth As New OutputModes(False, "Stored Polygon Specified Depth", "Polygon Boundary Map is computed at specified value and stored to disk.", True, False, False)
  Public Shared ReadOnly StoredPolygonBands As New OutputModes(False, "Stored Polygon Bands", "Contour Bands are computed at user-specified values and stored to disk.", True, False, False)
  ''' <summary>
  ''' Unknown is left out of AvailableTypes, so LoadFromDescription never matches it by its "N/A"
  ''' text and returns it only as the fallback.
  ''' </summary>
  Public Shared ReadOnly Unknown As New OutputModes(False, "N/A", "Unknown Output Mode", False, False, False)
  Public Shared ReadOnly AvailableTypes As List(Of OutputModes) =
    New List(Of OutputModes) From {DynamicSurface, DynamicPoint, StoredDefaultTerrain, StoredSpecifiedTerrain, StoredPoint, StoredPolygonSpecifiedDepth, StoredPolygonBands}

  ''' <summary>
  ''' Private, so the shared instances above are the only ones that exist.
  ''' </summary>
  Private Sub New(dynamic As Boolean, desc As String, longDesc As String, isVector As Boolean, useAlternateTerrain As Boolean, isPoint As Boolean)
    _description = desc
    _longDescription = longDesc
    _isDynamic = dynamic
    _isVector = isVector
    _isPoint = isPoint
    _useAlternateTerrain = useAlternateTerrain
  End Sub

  Public Shared Operator =(a As OutputModes, b As OutputModes) As Boolean
    ' A Nothing operand always gives False, even when both sides are Nothing; use Is Nothing for
    ' null checks.
    If a Is Nothing OrElse b Is Nothing Then Return False
    Return a.Equals(b)
  End Operator

  Public Shared Operator <>(a As OutputModes, b As OutputModes) As Boolean
    Return Not (a = b)
  End Operator

  Public Shared Function LoadFromDescription(description As String) As OutputModes
    ' This alternate description is accepted and mapped to the specified-depth mode.
    If description = "Stored Polygon Zero Depth" Then Return StoredPolygonSpecifiedDepth
    ' Matches Description exactly; no match returns Unknown rather than Nothing.
    Return If(AvailableTypes.FirstOrDefault(Function(mt) mt.Description = description), Unknown)
  End Function

  Public ReadOnly Property Description As String
    Get
      Return _description
    End Get
  End Property


  Public ReadOnly Property LongDescription As String
    Get
      Return _longDescription
    End Get
  End Property

  Public ReadOnly Property IsDynamic As Boolean
    Get
      Return _isDynamic
    End Get
  End Property
  ''' <summary>
  ''' Derived as the opposite of IsDynamic, so every mode is exactly one of the two; IsRaster does
  ''' the same for IsVector.
  ''' </summary>
  Public ReadOnly Property IsStored As Boolean
    Get
      Return Not _isDynamic
    End Get
  End Property

  Public ReadOnly Property IsVector As Boolean
    Get
      Return _isVector
    End Get
  End Property
  Public ReadOnly Property IsRaster As Boolean
    Get
      Return Not _isVector
    End Get
  End Property

  Public ReadOnly Property IsPoint As Boolean
    Get
      Return _isPoint
    End Get
  End Property


  Public ReadOnly Property UseAlternateTerrain As Boolean
    Get
      Return _useAlternateTerrain
    End Get
  End Property


End Class
End Namespace
