''' <summary>
''' Gives a read-only polyline layer named "Obstructed" that is tied to a RASXS cross-section layer,
''' with editing turned off and edit requests forwarded to the parent. SourceLayer and Geometry both
''' come from that RASXS layer. The HDF group and count attribute names are empty strings, and HDF
''' load and save do nothing. The class does not override Feature, so its features come from the
''' PolylineFeatureLayer and FeatureLayer base logic.
''' </summary>
Public Class BlockedObstructionIndicatorLayer
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer, IVirtualFeatureLayer
    Dim _xs As RASXS
    Public Overrides ReadOnly Property CanEdit As Boolean
        Get
            Return _CanEdit
        End Get
    End Property
    Dim _CanEdit As Boolean = False

    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get
    End Property
    Dim _ForwardEditRequestsToParent As Boolean = True
    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Obstructed"
        End Get
    End Property
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _xs?.Geometry
        End Get
    End Property
    Public ReadOnly Property Layer As FeatureLayer
        Get
            Return Me
        End Get
    End Property
    Public ReadOnly Property SourceLayer As FeatureLayer Implements IVirtualFeatureLayer.SourceLayer
        Get
            Return _xs
        End Get
    End Property
    Public ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return ""
        End Get
    End Property
    Public ReadOnly Property CountAttributeName As String Implements IVirtualFeatureLayer.CountAttributeName
        Get
            Return ""
        End Get
    End Property
    Public Sub New(xsLayer As RASXS)
        MyBase.New("Obstructed")
        _xs = xsLayer
    End Sub

    Public Sub HDFLoadFeatureTable(hr As H5Assist.VB.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable

    End Sub

    Public Sub HDFSaveFeatureTable(hw As H5Assist.VB.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable

    End Sub
End Class
