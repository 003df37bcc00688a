' Holds ineffective flow area polygons for an RASGeometry under the HDF group
' "Geometry/Ineffective Flow Areas", and can build such a layer from a binary stream. Stream reads
' a polygon count followed by that many polygons. It adds them while table reloads and
' feature-changed events are held off, then turns both back on.
Imports System.IO
Public Class IneffectiveFlowAreaLayer
    Inherits ObstructionAreaLayer

    Sub New(geometry As RASGeometry)
        MyBase.New("Ineffective Flow Areas", geometry)
    End Sub

    Private _HDFGroupName As String = "Geometry/Ineffective Flow Areas"

    Public Overrides ReadOnly Property HDFGroupName As String
        Get
            Return _HDFGroupName
        End Get
    End Property

    Private _SimpleFeaturetypeName As String = "Ineffective Flow Area"
    Public Overrides Property SimpleFeatureTypeName As String
        Get
            Return _SimpleFeaturetypeName
        End Get
        Set(value As String)
            _SimpleFeaturetypeName = value
        End Set
    End Property

    Private _ForwardEditRequestsToParent As Boolean = True

    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Ineffective Flow Areas"
        End Get
    End Property

    Public Shared Overloads Function Stream(br As BinaryReader, geom As RASGeometry) As IneffectiveFlowAreaLayer
        Dim ifaLayer As New IneffectiveFlowAreaLayer(geom)
        ' The feature table has to exist before suppression is set and features are added.
        ifaLayer.InitializeEmptyFeatureTable()
        ifaLayer.SuppressTableReload(True)
        ifaLayer.SuppressFeatureChanged(True)

        ' The stored value is a count, so subtracting one gives the last index. A count of 3 reads
        ' polygons 0, 1 and 2; a count of 0 gives 0 To -1, which reads none.
        Dim icnt As Integer = br.ReadInt32 - 1
        For i As Integer = 0 To icnt
            Dim pp As Polygon = RasMapperLib.Polygon.Stream(br)
            ifaLayer.AddFeature(pp)
        Next
        ' Turned back on in reverse order only after every polygon is added, so no per-feature
        ' change event or table reload happens inside the loop.
        ifaLayer.SuppressFeatureChanged(False)
        ifaLayer.SuppressTableReload(False)
        Return ifaLayer
    End Function

    ''' <summary>
    ''' Only flags the layer for recomputation; the result is always True.
    ''' </summary>
    Public Function EnsureIneffectiveFlowAreas() As Boolean
        Me.NeedToRecompute()
        Return True
    End Function


End Class
