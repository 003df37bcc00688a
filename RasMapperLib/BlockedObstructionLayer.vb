''' <summary>
''' Holds the blocked obstruction polygons of a RAS geometry under a fixed HDF group and forwards
''' edit requests to the parent. The shared Stream function rebuilds a layer from a binary reader.
''' It reads an Int32 count and then that many polygons, adding each one to an empty feature table
''' while table reloads and feature-changed notifications are suppressed.
''' </summary>
Public Class BlockedObstructionLayer
    Inherits ObstructionAreaLayer

    Public Overrides ReadOnly Property HDFGroupName As String
        Get
            Return "Geometry/Blocked Obstruction"
        End Get
    End Property

    Public Overrides Property SimpleFeatureTypeName As String = "Blocked Obstruction"

    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Blocked Obstructions"
        End Get
    End Property

    Public Sub New(geometry As RASGeometry)
        MyBase.New("Blocked Obstructions", geometry)
    End Sub

    Public Shared Overloads Function Stream(br As IO.BinaryReader, geom As RASGeometry) As BlockedObstructionLayer
        Dim bopl As New BlockedObstructionLayer(geom)
        bopl.InitializeEmptyFeatureTable()
        bopl.SuppressTableReload(True)
        bopl.SuppressFeatureChanged(True)

        Dim polyCnt = br.ReadInt32

        For i = 0 To polyCnt - 1
            Dim p = RasMapperLib.Polygon.Stream(br)
            bopl.AddFeature(p)
        Next

        Return bopl
    End Function

    ''' <summary>
    ''' Flags the layer for recomputation and then reports success, whatever the state of the layer.
    ''' </summary>
    Public Function EnsureBlockedObstructions() As Boolean
        NeedToRecompute()
        Return True
    End Function

End Class
