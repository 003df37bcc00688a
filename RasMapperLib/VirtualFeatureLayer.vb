' Presents another layer's features under its own node. It takes the source's name and snapshots
' the source's capability flags and names at construction. Feature lookup, context-menu titles,
' plot options and column groups are delegated to the source on each call. An optional row
' predicate is kept for the base class, and a count attribute name is kept for callers. On save it
' writes the names of its ancestors as a pipe-separated attribute, up to and including the first
' ancestor that is not itself virtual.
Imports System.Data
Imports System.Xml

Public Class VirtualFeatureLayer
    Inherits FeatureLayer
    Implements IVirtualFeatureLayer

    ''' <summary>
    ''' Attribute name shared by XMLSaveMetadata and GetParentIdentifierFromXML, so the two stay in
    ''' step.
    ''' </summary>
    Const sParentIdentifiers As String = "ParentIdentifiers"

    Dim _sourceLayer As FeatureLayer
    Dim _countAttributeName As String
    ''' <summary>
    ''' Filled on the first call to GetUniqueColumnGroupCopies and reused afterwards.
    ''' </summary>
    Dim _uniqueColumnGroups As List(Of DataColumnGroup)

    ''' <summary>
    ''' These fields are copied from the source once, in the constructor, so later changes on the
    ''' source are not reflected here.
    ''' </summary>
    Dim _ForwardEditRequestsToParent As Boolean
    Dim _CanMoveToAnotherLevel As Boolean
    Dim _CanMoveWithinLevel As Boolean
    Dim _CanRename As Boolean
    Dim _CanRemove As Boolean
    Dim _UsesParentSourceFilename As Boolean
    Dim _BaseGroupType As Type
    Dim _CanChangeCheck As Boolean
    Dim _CanEdit As Boolean
    Dim _CanExportAsPoints As Boolean
    Dim _CanExportAsShapefile As Boolean
    Dim _CanFeaturesBeCopied As Boolean
    Dim _CanLabelFeatures As Boolean
    Dim _CanRenderWithSiblings As Boolean
    Dim _CanZoomToLayer As Boolean
    ''' <summary>
    ''' The only field here that is not copied from the source.
    ''' </summary>
    Dim _DefaultLayerName As String = "Virtual Feature Layer"
    Dim _FeatureColumnName As String
    Dim _LayerPropertiesText As String
    Dim _RefreshOnNodeSelection As Boolean
    Dim _SimpleFeatureTypeName As String
    Dim _SourceFilename As String
    Dim _FeatureRowFilter As Predicate(Of DataRow)

    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get
    End Property

    Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean
        Get
            Return _CanMoveToAnotherLevel
        End Get
    End Property

    Public Overrides ReadOnly Property CanMoveWithinLevel As Boolean
        Get
            Return _CanMoveWithinLevel
        End Get
    End Property

    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            Return _CanRename
        End Get
    End Property

    Public Overrides ReadOnly Property CanRemove As Boolean
        Get
            Return _CanRemove
        End Get
    End Property

    Public Overrides ReadOnly Property UsesParentSourceFilename As Boolean
        Get
            Return _UsesParentSourceFilename
        End Get
    End Property

    Public Overrides ReadOnly Property BaseGroupType As Type
        Get
            Return _BaseGroupType
        End Get
    End Property

    Public Overrides ReadOnly Property CanChangeCheck As Boolean
        Get
            Return _CanChangeCheck
        End Get
    End Property

    Public Overrides ReadOnly Property CanEdit As Boolean
        Get
            Return _CanEdit
        End Get
    End Property

    Public Overrides ReadOnly Property CanExportAsPoints As Boolean
        Get
            Return _CanExportAsPoints
        End Get
    End Property

    Public Overrides ReadOnly Property CanExportAsShapefile As Boolean
        Get
            Return _CanExportAsShapefile
        End Get
    End Property

    Public Overrides ReadOnly Property CanFeaturesBeCopied As Boolean
        Get
            Return _CanFeaturesBeCopied
        End Get
    End Property

    Public Overrides ReadOnly Property CanLabelFeatures As Boolean
        Get
            Return _CanLabelFeatures
        End Get
    End Property

    Public Overrides ReadOnly Property CanRenderWithSiblings As Boolean
        Get
            Return _CanRenderWithSiblings
        End Get
    End Property

    Public Overrides ReadOnly Property CanZoomToLayer As Boolean
        Get
            Return _CanZoomToLayer
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return _DefaultLayerName
        End Get
    End Property

    Public Overrides ReadOnly Property FeatureColumnName As String
        Get
            Return _FeatureColumnName
        End Get
    End Property

    Public Overrides ReadOnly Property LayerPropertiesText As String
        Get
            Return _LayerPropertiesText
        End Get
    End Property

    Public Overrides ReadOnly Property RefreshOnNodeSelection As Boolean
        Get
            Return _RefreshOnNodeSelection
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other overrides, this one and SourceFilename are writable, so they can drift from
    ''' the source after construction.
    ''' </summary>
    Public Overrides Property SimpleFeatureTypeName As String
        Get
            Return _SimpleFeatureTypeName
        End Get
        Set(value As String)
            _SimpleFeatureTypeName = value
        End Set
    End Property

    Public Overrides Property SourceFilename As String
        Get
            Return _SourceFilename
        End Get
        Set(value As String)
            _SourceFilename = value
        End Set
    End Property

    Public Overrides ReadOnly Property FeatureRowFilter As Predicate(Of DataRow)
        Get
            Return _FeatureRowFilter
        End Get
    End Property

    Public Overrides ReadOnly Property Extent As Extent
        Get
            ' The extent is recomputed on every read before the base value is returned.
            ComputeExtent()
            Return MyBase.Extent
        End Get
    End Property

    ''' <summary>
    ''' Returns the instance itself, typed as FeatureLayer.
    ''' </summary>
    ReadOnly Property Layer As FeatureLayer
        Get
            Return Me
        End Get
    End Property

    ReadOnly Property SourceLayer As FeatureLayer Implements IVirtualFeatureLayer.SourceLayer
        Get
            Return _sourceLayer
        End Get
    End Property

    ReadOnly Property CountAttributeName As String Implements IVirtualFeatureLayer.CountAttributeName
        Get
            Return _countAttributeName
        End Get
    End Property

    Public Sub New(sourceLayer As FeatureLayer, countAttributeName As String, Optional featureRowFilter As Predicate(Of DataRow) = Nothing)
        ' sourceLayer is dereferenced here, so it must not be Nothing.
        MyBase.New(sourceLayer.Name)

        ' The source must be assigned before the plot option calls below, because those
        ' overridable methods delegate to SourceLayer.
        _sourceLayer = sourceLayer
        _countAttributeName = countAttributeName
        _FeatureRowFilter = featureRowFilter

        _ForwardEditRequestsToParent = _sourceLayer.ForwardEditRequestsToParent
        _CanMoveToAnotherLevel = _sourceLayer.CanMoveToAnotherLevel
        _CanMoveWithinLevel = _sourceLayer.CanMoveWithinLevel
        _CanRename = _sourceLayer.CanRename
        _CanRemove = _sourceLayer.CanRemove
        _UsesParentSourceFilename = _sourceLayer.UsesParentSourceFilename
        _BaseGroupType = _sourceLayer.BaseGroupType
        _CanChangeCheck = _sourceLayer.CanChangeCheck
        _CanEdit = _sourceLayer.CanEdit
        _CanExportAsPoints = _sourceLayer.CanExportAsPoints
        _CanExportAsShapefile = _sourceLayer.CanExportAsShapefile
        _CanFeaturesBeCopied = _sourceLayer.CanFeaturesBeCopied
        _CanLabelFeatures = _sourceLayer.CanLabelFeatures
        _CanRenderWithSiblings = _sourceLayer.CanRenderWithSiblings
        _CanZoomToLayer = _sourceLayer.CanZoomToLayer
        _FeatureColumnName = _sourceLayer.FeatureColumnName
        _LayerPropertiesText = _sourceLayer.LayerPropertiesText
        _RefreshOnNodeSelection = _sourceLayer.RefreshOnNodeSelection
        Me.SimpleFeatureTypeName = _sourceLayer.SimpleFeatureTypeName
        Me.SourceFilename = _sourceLayer.SourceFilename

        ' AvailablePlotOptions is replaced with a fresh collection before it is filled with the
        ' source's static options.
        Me.AvailablePlotOptions = New PlotOptionCollection
        Dim staticPOs = GetStaticPlotOptions()
        If staticPOs IsNot Nothing Then
            For Each p In staticPOs
                Me.AvailablePlotOptions.Add(p)
            Next
        End If

        ' Only AvailablePlotOptions is assigned in this constructor, so SelectedPlotOptions must
        ' already exist from the base class.
        Dim defPOs = GetDefaultPlotOptions()
        For Each p In defPOs
            Me.SelectedPlotOptions.Add(p)
        Next
    End Sub

    Protected Friend Overrides Function GetCMSTitle(fid As Integer) As String
        ' Falls back to the base title only when there is no source.
        If SourceLayer Is Nothing Then
            Return MyBase.GetCMSTitle(fid)
        Else
            Return SourceLayer.GetCMSTitle(fid)
        End If
    End Function

    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        If SourceLayer Is Nothing Then
            Return MyBase.GetStaticPlotOptions()
        Else
            Return SourceLayer.GetStaticPlotOptions()
        End If
    End Function

    Public Overrides Function GetDefaultPlotOptions() As List(Of PlotOption)
        If SourceLayer Is Nothing Then
            Return MyBase.GetDefaultPlotOptions()
        Else
            Return SourceLayer.GetDefaultPlotOptions()
        End If
    End Function

    Public Overrides Function Feature(fId As Integer) As Feature
        ' Feature ids are the source's ids, and the lookup goes straight to the source.
        Return SourceLayer.Feature(fId)
    End Function

    Protected Overrides Sub XMLSaveMetadata(doc As XmlDocument, xmlEl As XmlElement)
        ' Base metadata is written first, then the ancestor chain is added as an extra attribute.
        MyBase.XMLSaveMetadata(doc, xmlEl)
        Dim parentIDs As String = GetParentIdentifiers()
        xmlEl.SetAttribute(sParentIdentifiers, parentIDs)
    End Sub

    ''' <summary>
    ''' Walks up from the parent and appends each name followed by a pipe. It stops after the first
    ''' ancestor that is not a VirtualFeatureLayer. For example, if the parent is virtual V2, then
    ''' non-virtual P, then Root, the result is "V2|P". With no parent, the result is "".
    ''' </summary>
    Public Overrides Function GetParentIdentifiers() As String
        Dim parentIDs As String = ""
        Dim parent = Me.Parent
        Dim count As Integer = 0 ' no other vfl allowed
        While (parent IsNot Nothing AndAlso count = 0)
            Dim lyr = TryCast(parent, VirtualFeatureLayer)
            If lyr Is Nothing Then
                count += 1
            End If
            parentIDs &= parent.Name & "|"
            parent = parent.Parent
        End While

        ' Removes the trailing separator left by the last appended name.
        parentIDs = parentIDs.TrimEnd("|"c)
        Return parentIDs
    End Function

    Shared Function GetParentIdentifierFromXML(xmlEl As XmlElement) As String
        ' Reads the chain written by XMLSaveMetadata, with an empty-string default.
        Return Utilities.XML.StringAttribute(xmlEl, sParentIdentifiers, "")
    End Function

    Public Overrides Function GetUniqueColumnGroups() As List(Of DataColumnGroup)
        ' Not cached, unlike the copies below, so each call asks the source again.
        Return _sourceLayer.GetUniqueColumnGroups()
    End Function

    ''' <summary>
    ''' Makes a unique copy of each DataColumnGroup for this instance in a list, and returns that list. Instance
    ''' is overriden by an inherited class. 
    ''' </summary>
    Public Overrides Function GetUniqueColumnGroupCopies() As List(Of DataColumnGroup)
        ' The first call takes the source's copies and keeps them. Later calls return that same
        ' list, so changes the source makes afterwards are not seen.
        If _uniqueColumnGroups Is Nothing Then
            _uniqueColumnGroups = _sourceLayer.GetUniqueColumnGroupCopies()
        End If
        Return _uniqueColumnGroups
    End Function
End Class
