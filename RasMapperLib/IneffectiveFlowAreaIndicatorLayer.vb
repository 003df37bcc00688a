''' <summary>
''' Polyline layer that stands in as a virtual view of a cross section layer (RASXS) rather than
''' holding its own stored data. SourceLayer returns that cross section layer, and Geometry is read
''' from it through a null-conditional, so it is Nothing when no cross section was given. The layer
''' cannot be edited itself, while edit requests are forwarded to its parent. Both HDF methods are
''' empty and the group and count attribute names are empty strings, so nothing is saved or loaded
''' for it directly.
''' </summary>
Public Class IneffectiveFlowAreaIndicatorLayer : Inherits PolylineFeatureLayer : Implements IGeometryLayer, IVirtualFeatureLayer
    Private _xs As RASXS

    Public Overrides ReadOnly Property CanEdit As Boolean
        Get
            Return _CanEdit
        End Get
    End Property

    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get
    End Property

    Sub New(xsLayer As RASXS)
        MyBase.New("Ineffective")
        _xs = xsLayer
    End Sub

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Ineffective"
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

    Dim _CanEdit As Boolean = False
    Dim _ForwardEditRequestsToParent As Boolean = True 'this is so edit requests this layer make it to the XS Layer

    Public Sub HDFLoadFeatureTable(hr As H5Assist.VB.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable

    End Sub

    Public Sub HDFSaveFeatureTable(hw As H5Assist.VB.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable

    End Sub


End Class
