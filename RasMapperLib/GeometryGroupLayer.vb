' Defines group layers that hold other layers and carry flags for whether the user may remove,
' rename or edit them. GroupLayer keeps these flags in fields. It writes each flag to XML only
' when it is True and reads it back with False as the default, so a missing attribute and a False
' flag round-trip the same way. GeometryGroupLayer ties a group to an RASGeometry and stores
' nothing in HDF itself. InterpretationOverrideGroupLayer decides whether it has data by looking
' at the regions layer it was given.
Imports System.Xml
Imports H5Assist.VB

Public Class GroupLayer : Inherits Layer
    Dim _CanEdit As Boolean = False
    Public Overrides ReadOnly Property CanEdit As Boolean
        Get
            Return _CanEdit
        End Get
    End Property
    Dim _CanRemove As Boolean = False
    Public Overrides ReadOnly Property CanRemove As Boolean
        Get
            Return _CanRemove
        End Get
    End Property
    Dim _CanRename As Boolean = False
    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            Return _CanRename
        End Get
    End Property

    Sub New()
        Me.New("", False, False)
    End Sub

    ''' <summary>
    ''' canRemove and canRename are fixed here; CanEdit can only become True through
    ''' XMLLoadMetadata.
    ''' </summary>
    Sub New(lyrName As String, Optional canRemove As Boolean = False, Optional canRename As Boolean = False)
        MyBase.New(lyrName)
        _CanRemove = canRemove
        _CanRename = canRename
    End Sub

    Protected Overrides Sub XMLSaveMetadata(doc As XmlDocument, xmlEl As XmlElement)
        MyBase.XMLSaveMetadata(doc, xmlEl)
        ' Flags are read through the overridable properties, so a subclass that overrides them
        ' decides what gets written; a False flag adds no attribute at all.
        If CanRemove Then xmlEl.SetAttribute("CanRemove", "True")
        If CanRename Then xmlEl.SetAttribute("CanRename", "True")
        If CanEdit Then xmlEl.SetAttribute("CanEdit", "True")
    End Sub

    Protected Overrides Sub XMLLoadMetadata(xmlNode As XmlElement)
        MyBase.XMLLoadMetadata(xmlNode)
        ' Each flag falls back to False when its attribute is absent, matching the save side.
        _CanRemove = Utilities.XML.BooleanAttribute(xmlNode, "CanRemove", False)
        _CanRename = Utilities.XML.BooleanAttribute(xmlNode, "CanRename", False)
        _CanEdit = Utilities.XML.BooleanAttribute(xmlNode, "CanEdit", False)
    End Sub

    ''' <summary>
    ''' Public entry to the protected loader; because XMLLoadMetadata is overridable, the call runs
    ''' the most derived version, base metadata included.
    ''' </summary>
    Public Sub XMLLoadJustMetadata(xmlel As XmlElement)
        XMLLoadMetadata(xmlel)
    End Sub
End Class

Public Class UserDefinedMapGroupLayer : Inherits GroupLayer
    Sub New(lyrName As String)
        MyBase.New(lyrName)
    End Sub
End Class

Public Class GeometryGroupLayer : Inherits GroupLayer : Implements IGeometryLayer
    ''' <summary>
    ''' These fields belong to this class, not to GroupLayer. Nothing here assigns them, so the
    ''' overriding properties below return False whatever GroupLayer loads from XML.
    ''' </summary>
    Dim _CanEdit As Boolean = False
    Public Overrides ReadOnly Property CanEdit As Boolean
        Get
            Return _CanEdit
        End Get
    End Property
    Dim _CanRemove As Boolean = False
    Public Overrides ReadOnly Property CanRemove As Boolean
        Get
            Return _CanRemove
        End Get
    End Property
    Dim _CanRename As Boolean = False
    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            Return _CanRename
        End Get
    End Property
    ''' <summary>
    ''' Defaults to True and nothing in this class changes it.
    ''' </summary>
    Dim _ForwardEditRequestsToParent As Boolean = True
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get
    End Property
    Public ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property
    Dim _Geometry As RASGeometry

    Sub New(geometry As RASGeometry, lyrName As String)
        MyBase.New(lyrName)
        _Geometry = geometry
    End Sub
    ''' <summary>
    ''' Runs the base edit-session start first, then expands the group only when it is the selected
    ''' layer.
    ''' </summary>
    Public Overrides Sub OnStartEditSession()
        MyBase.OnStartEditSession()
        If IsSelected Then Expand()
    End Sub
    ''' <summary>
    ''' Both HDF methods are empty and HDFGroupName is an empty string, so the group itself writes
    ''' and reads nothing in an HDF file.
    ''' </summary>
    Public Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable

    End Sub
    Public Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable

    End Sub

End Class

Public Class InterpretationOverrideGroupLayer : Inherits GeometryGroupLayer
    Sub New(geometry As RASGeometry, lyrName As String, regionsLayer As PolygonFeatureLayer)
        MyBase.New(geometry, lyrName)
        _regionsLayer = regionsLayer
    End Sub
    Private _regionsLayer As PolygonFeatureLayer
    ''' <summary>
    ''' The result depends on the runtime type of the regions layer, tested in this order. If
    ''' _regionsLayer is Nothing, both TypeOf tests fail and the base method decides; hr is only
    ''' passed on in that fallback.
    ''' </summary>
    Public Overrides Function LayerHasData(Optional hr As H5Assist.VB.H5Reader = Nothing) As Boolean
        If TypeOf _regionsLayer Is InterpretationOverrideLayer Then
            Return CType(_regionsLayer, InterpretationOverrideLayer).ClassificationLayer IsNot Nothing

        ElseIf TypeOf _regionsLayer Is RasLandCoverRegions Then
            ' For land cover regions, having data means the geometry's N value association has a
            ' layer attached.
            Return CType(_regionsLayer, RasLandCoverRegions).Geometry.NValueAssociation.Layer IsNot Nothing

        Else
            Return MyBase.LayerHasData(hr) 'use default method
        End If

    End Function
End Class
