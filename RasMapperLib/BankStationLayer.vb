''' <summary>
''' Presents each cross section's bank stations from a RASXS layer as a read-only two-point
''' multipoint feature. Feature reads the left and right bank station values and the cross section's
''' polyline for the same id. It then places one point at each of those distances along the line.
''' Editing is disabled, and edit requests are forwarded to the parent, which SourceLayer exposes as
''' the RASXS layer; Geometry also comes from it. The HDF group and count attribute names are empty,
''' and HDF load and save do nothing. The layer therefore holds no data of its own and only reflects
''' its source.
''' </summary>
Public Class BankStationLayer
    Inherits MultiPointFeatureLayer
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
            Return "Bank Stations"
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
        MyBase.New("Bank Stations")
        _xs = xsLayer
    End Sub

    Public Overrides Function Feature(fId As Integer) As Feature
        Dim pts As New PointMs
        Dim lob As Double = _xs.GetLeftBankStation(fId)
        Dim rob As Double = _xs.GetRightBankStation(fId)
        Dim pl As Polyline = _xs.GetPolyline(fId)
        If pl Is Nothing OrElse pl.Count < 2 Then Return New MultiPoint(pts)
        pts.Add(pl.PointAtDistance(lob).PointM)
        pts.Add(pl.PointAtDistance(rob).PointM)
        Return New MultiPoint(pts)
    End Function

    Public Sub HDFLoadFeatureTable(hr As H5Assist.VB.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable

    End Sub

    Public Sub HDFSaveFeatureTable(hw As H5Assist.VB.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable

    End Sub
End Class
