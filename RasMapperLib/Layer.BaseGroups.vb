''' <summary>
''' A top-level group of the layer tree (features, geometries, results ...). Its tree state is
''' kept as attributes of the group's XML element.
''' </summary>
Public MustInherit Class BaseGroup
    Inherits TreeNode

    Public MustOverride ReadOnly Property NodeName As String
    Public MustOverride ReadOnly Property NodeText As String
    Public MustOverride ReadOnly Property XMLNodeName As String

    Protected Sub New()
        Name = NodeName
        Text = NodeText
        Checked = True
    End Sub

    Public Sub SaveTreeNodeState(el As XmlElement)
        el.SetAttribute("Checked", Checked.ToString())
        el.SetAttribute("Expanded", IsExpanded.ToString())
    End Sub

    Public Sub LoadTreeNodeState(el As XmlElement)
        Checked = Utilities.XML.BooleanAttribute(el, "Checked", Checked)
        IsExpanded = Utilities.XML.BooleanAttribute(el, "Expanded", IsExpanded)
    End Sub

    ''' <summary>
    ''' Called after the group's layers are loaded from a .rasmap file (or found absent).
    ''' </summary>
    Public Overridable Sub LoadCompleted()
    End Sub

    ''' <summary>
    ''' The first layer with the name (case ignored), searched at every depth.
    ''' </summary>
    Public Function FindLayer(layerName As String) As Layer
        Return FindLayer(Nodes, layerName)
    End Function

    Private Shared Function FindLayer(tns As TreeNodeCollection, layerName As String) As Layer
        For Each tn In tns
            Dim lyr = TryCast(tn, Layer)
            If lyr IsNot Nothing AndAlso String.Equals(lyr.Name, layerName, StringComparison.OrdinalIgnoreCase) Then Return lyr
            Dim found = FindLayer(tn.Nodes, layerName)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function
End Class

''' <summary>
''' Tree group for user feature layers; it always holds the "Profile Lines" layer.
''' </summary>
Public Class FeaturesGroup
    Inherits BaseGroup

    Public Const sFeatures As String = "Features"
    Public Const sProfileLines As String = "Profile Lines"

    Public Overrides ReadOnly Property NodeName As String
        Get
            Return sFeatures
        End Get
    End Property
    Public Overrides ReadOnly Property NodeText As String
        Get
            Return sFeatures
        End Get
    End Property
    Public Overrides ReadOnly Property XMLNodeName As String
        Get
            Return sFeatures
        End Get
    End Property

    Public ReadOnly Property ProfileLineLayer As PolylineFeatureLayer
        Get
            Return TryCast(FindLayer(sProfileLines), PolylineFeatureLayer)
        End Get
    End Property

    Public Sub EnsureProfileLinesLayer()
        If ProfileLineLayer Is Nothing Then Nodes.Add(New PolylineFeatureLayer(sProfileLines))
    End Sub

    Public Overrides Sub LoadCompleted()
        EnsureProfileLinesLayer()
    End Sub
End Class

''' <summary>
''' Tree group for geometry files, keyed by source file.
''' </summary>
Public Class GeometriesGroup
    Inherits BaseGroup

    Public Const sGeometries As String = "Geometries"

    Public Overrides ReadOnly Property NodeName As String
        Get
            Return sGeometries
        End Get
    End Property
    Public Overrides ReadOnly Property NodeText As String
        Get
            Return sGeometries
        End Get
    End Property
    Public Overrides ReadOnly Property XMLNodeName As String
        Get
            Return sGeometries
        End Get
    End Property

    ''' <summary>
    ''' The geometry of the file (top level, case ignored), added under the given name when absent.
    ''' </summary>
    Public Function EnsureGeometry(layerName As String, hdfFilename As String) As RASGeometry
        For Each g In Nodes.OfType(Of RASGeometry)()
            If String.Equals(g.SourceFilename, hdfFilename, StringComparison.OrdinalIgnoreCase) Then Return g
        Next
        Dim geom As New RASGeometry(hdfFilename)
        If Not String.IsNullOrEmpty(layerName) Then geom.SetDisplayName(layerName)
        Nodes.Add(geom)
        Return geom
    End Function
End Class

''' <summary>
''' Tree group for event-condition files, keyed by source file.
''' </summary>
Public Class EventsGroup
    Inherits BaseGroup

    Public Const sEvents As String = "Event Conditions"

    Public Overrides ReadOnly Property NodeName As String
        Get
            Return sEvents
        End Get
    End Property
    Public Overrides ReadOnly Property NodeText As String
        Get
            Return sEvents
        End Get
    End Property
    Public Overrides ReadOnly Property XMLNodeName As String
        Get
            Return "EventConditions"
        End Get
    End Property

    Public Function EnsureEvent(layerName As String, hdfFilename As String) As RASEventConditions
        For Each ev In Nodes.OfType(Of RASEventConditions)()
            If String.Equals(ev.SourceFilename, hdfFilename, StringComparison.OrdinalIgnoreCase) Then Return ev
        Next
        Dim evc As New RASEventConditions(hdfFilename)
        If Not String.IsNullOrEmpty(layerName) Then evc.SetDisplayName(layerName)
        Nodes.Add(evc)
        Return evc
    End Function
End Class

''' <summary>
''' Tree group for general map layers (land cover, images, web maps ...).
''' </summary>
Public Class MapLayersGroup
    Inherits BaseGroup

    Public Const sMapLayers As String = "Map Layers"

    Public Overrides ReadOnly Property NodeName As String
        Get
            Return sMapLayers
        End Get
    End Property
    Public Overrides ReadOnly Property NodeText As String
        Get
            Return sMapLayers
        End Get
    End Property
    Public Overrides ReadOnly Property XMLNodeName As String
        Get
            Return "MapLayers"
        End Get
    End Property
End Class
