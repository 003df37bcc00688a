Imports System.Reflection

''' <summary>
''' Base of every map layer in the layer tree: a named tree node with an optional source file, an
''' extent, plot options, an error message, and its XML form in the .rasmap file
''' (&lt;Layer Name Type Checked Filename&gt; with the layer's metadata and child layers).
''' </summary>
Public MustInherit Class Layer
    Inherits TreeNode

    Protected _extent As Extent
    ''' <summary>
    ''' HDF group under which geometry layers store their features.
    ''' </summary>
    Public Const GeospatialGroupName As String = "Geometry"
    Private _sourceFilename As String = ""
    Private ReadOnly _forwardEditRequestsToParent As Boolean

    Public Property ErrorMessage As String = ""
    Public Property AvailablePlotOptions As New PlotOptionCollection
    Public Property SelectedPlotOptions As New PlotOptionCollection
    Public Property IsEditing As Boolean
    Public Property IsDebugLayer As Boolean

    Protected Sub New()
        Me.New("")
    End Sub

    Protected Sub New(name As String)
        Me.Name = name
        Me.Text = name
    End Sub

    Protected Sub New(name As String, filename As String)
        Me.New(name)
        _sourceFilename = If(filename, "")
    End Sub

    Protected Sub New(name As String, forwardEditRequestsToParent As Boolean)
        Me.New(name)
        _forwardEditRequestsToParent = forwardEditRequestsToParent
    End Sub

#Region "Source file"
    ''' <summary>
    ''' Setting a different name calls OnSourceFilenameChanged with the old one.
    ''' </summary>
    Public Overridable Property SourceFilename As String
        Get
            Return _sourceFilename
        End Get
        Set(value As String)
            Dim old = _sourceFilename
            _sourceFilename = If(value, "")
            If old <> _sourceFilename Then OnSourceFilenameChanged(old)
        End Set
    End Property

    Protected Overridable Sub OnSourceFilenameChanged(oldName As String)
    End Sub

    Public ReadOnly Property SourceFileExists As Boolean
        Get
            Return Not String.IsNullOrEmpty(_sourceFilename) AndAlso System.IO.File.Exists(_sourceFilename)
        End Get
    End Property

    ''' <summary>
    ''' Last write time of the source file; Date.MinValue when there is none.
    ''' </summary>
    Public ReadOnly Property SourceFileDate As Date
        Get
            Return If(SourceFileExists, System.IO.File.GetLastWriteTime(_sourceFilename), Date.MinValue)
        End Get
    End Property

    Public ReadOnly Property SourceFileDateString As String
        Get
            Return If(SourceFileExists, Utilities.DSS.ConvertToDSSDateTime(SourceFileDate), "")
        End Get
    End Property

    Public Overridable Function DateLastModified() As Date
        Return SourceFileDate
    End Function

    Public Overridable Function GetAllSourceFiles() As List(Of String)
        Dim files As New List(Of String)
        If Not String.IsNullOrEmpty(_sourceFilename) Then files.Add(_sourceFilename)
        Return files
    End Function

    Public Overridable Function GetAllAvailableSourceFiles() As List(Of String)
        Return GetAllSourceFiles().Where(Function(f) System.IO.File.Exists(f)).ToList()
    End Function

    Public Overridable Function GetAllVirtualizingFiles() As List(Of String)
        Return New List(Of String)
    End Function

    Public Overridable Function GetDependencyFiles() As List(Of String)
        Return New List(Of String)
    End Function

    Public Overridable Function AllSourceFilesExist() As Boolean
        Return GetAllSourceFiles().All(Function(f) System.IO.File.Exists(f))
    End Function

    Public Overridable Function GetLayersThatDependOnMe() As List(Of Layer)
        Return New List(Of Layer)
    End Function

    Public Overridable Function LayerHasData(Optional hr As H5Assist.VB.H5Reader = Nothing) As Boolean
        Return SourceFileExists
    End Function

    ''' <summary>
    ''' Base name for maps stored from this layer: the source file's folder and layer name.
    ''' </summary>
    Public Overridable ReadOnly Property StoredMapBaseFilename As String
        Get
            Dim folder = If(String.IsNullOrEmpty(_sourceFilename), "", IO.Path.GetDirectoryName(_sourceFilename))
            Return IO.Path.Combine(folder, Utilities.Path.EnsureFileCharacters(Name))
        End Get
    End Property
#End Region

    Public Const SourceFileDoesntExistMessage As String = "Source file does not exist."

    ''' <summary>
    ''' DateLastModified as a DSS date-time string; "" when unknown.
    ''' </summary>
    Public Function DateLastModifiedString() As String
        Dim d = DateLastModified()
        Return If(d = Date.MinValue, "", Utilities.DSS.ConvertToDSSDateTime(d))
    End Function

#Region "Tree and editing behaviour"
    Public Overridable ReadOnly Property DefaultLayerName As String
        Get
            Return Me.GetType().Name
        End Get
    End Property

    Public Sub SetDisplayName(displayName As String)
        Name = displayName
        Text = displayName
    End Sub

    Public Overridable ReadOnly Property Extent As Extent
        Get
            Return _extent
        End Get
    End Property

    Public Overridable ReadOnly Property BaseGroupType As Type
        Get
            Return GetType(MapLayersGroup)
        End Get
    End Property

    Public Overridable ReadOnly Property CanEdit As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overridable ReadOnly Property CanRemove As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overridable ReadOnly Property CanDelete As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overridable ReadOnly Property CanRename As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overridable ReadOnly Property CanMoveToAnotherLevel As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overridable ReadOnly Property CanMoveWithinLevel As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overridable ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return _forwardEditRequestsToParent
        End Get
    End Property
    Public Overridable ReadOnly Property UsesParentSourceFilename As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overridable ReadOnly Property RefreshOnNodeSelection As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overridable ReadOnly Property LayerPropertiesText As String
        Get
            Return If(String.IsNullOrEmpty(_sourceFilename), Name, Name & ": " & _sourceFilename)
        End Get
    End Property

    Public Overridable ReadOnly Property IsEditingData As Boolean
        Get
            Return IsEditing
        End Get
    End Property

    Public Overridable ReadOnly Property CanChangeCheck As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overridable ReadOnly Property CanRenderWithSiblings As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overridable ReadOnly Property CanZoomToLayer As Boolean
        Get
            Return Extent IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Title of the edit entry of the layer's context menu.
    ''' </summary>
    Protected Overridable Function GetEditContextMenuTitle() As String
        Return "Edit Layer"
    End Function

    ''' <summary>
    ''' Names of the ancestors, nearest first, joined by "|".
    ''' </summary>
    Public Overridable Function GetParentIdentifiers() As String
        Dim names As New List(Of String)
        Dim p = Parent
        While p IsNot Nothing
            names.Add(p.Name)
            p = p.Parent
        End While
        Return String.Join("|", names)
    End Function

    Public Overridable Function SetSelection(pointM As PointM, nearDistance As Double, selectionMode As SelectionMode, ByRef layerNeedsRedraw As Boolean) As Boolean
        Return False
    End Function

    Public Overridable Function SetSelection(ext As Extent, selectionMode As SelectionMode, selectionRange As SelectionRange, ByRef layerNeedsRedraw As Boolean) As Boolean
        Return False
    End Function

    Protected Overridable Sub OnLayerCheckChanged()
    End Sub

    ''' <summary>
    ''' The map view is not part of this library, so there is nothing to zoom here.
    ''' </summary>
    Public Sub ZoomToLayer()
    End Sub

    ''' <summary>
    ''' Direct children of type T, in tree order.
    ''' </summary>
    Public Function ChildrenOfType(Of T As TreeNode)() As List(Of T)
        Return Nodes.OfType(Of T)().ToList()
    End Function

    ''' <summary>
    ''' A layer of type T for the file: found among the group's children, else made by create and
    ''' added to the group (when there is one). An empty file name gives Nothing.
    ''' </summary>
    Public Shared Function TryFindOrCreateLayer(Of T As Layer)(filename As String, group As TreeNode, create As Func(Of T)) As T
        If String.IsNullOrEmpty(filename) Then Return Nothing
        If group IsNot Nothing Then
            For Each lyr In group.Nodes.OfType(Of T)()
                If String.Equals(lyr.SourceFilename, filename, StringComparison.OrdinalIgnoreCase) Then Return lyr
            Next
        End If
        Dim created = create()
        If group IsNot Nothing AndAlso created IsNot Nothing Then group.Nodes.Add(created)
        Return created
    End Function
#End Region

#Region "Plot options"
    Public Overridable Function GetStaticPlotOptions() As List(Of PlotOption)
        Return New List(Of PlotOption)
    End Function

    Public Overridable Function GetDefaultPlotOptions() As List(Of PlotOption)
        Return New List(Of PlotOption)
    End Function
#End Region

#Region "XML"
    Public Const XMLLayerTag As String = "Layer"

    Public Shared Function GetTypeNameFromXML(el As XmlElement) As String
        Return If(el?.GetAttribute("Type"), "")
    End Function

    Public Shared Function GetLayerNameFromXML(el As XmlElement) As String
        Return If(el?.GetAttribute("Name"), "")
    End Function

    Public Shared Function GetRelativeFilenameFromXML(el As XmlElement) As String
        Return If(el?.GetAttribute("Filename"), "")
    End Function

    ''' <summary>
    ''' One layer made from its element (see LoadLayer).
    ''' </summary>
    Public Shared Function LoadLayerNew(el As XmlElement) As Layer
        Return LoadLayer(el)
    End Function

    ''' <summary>
    ''' One layer made from its element, a relative Filename resolved against baseFilename (or
    ''' the .rasmap file when that is empty).
    ''' </summary>
    Public Shared Function XMLLoadFilename(node As XmlNode, baseFilename As String) As Layer
        Dim el = TryCast(node, XmlElement)
        If el Is Nothing Then Return Nothing
        Dim fn = GetRelativeFilenameFromXML(el)
        If Not String.IsNullOrEmpty(fn) AndAlso Not String.IsNullOrEmpty(baseFilename) AndAlso Not IO.Path.IsPathRooted(fn) Then
            el = DirectCast(el.Clone(), XmlElement)
            el.SetAttribute("Filename", Utilities.Path.MakeAbsolute(fn, baseFilename))
        End If
        Return LoadLayer(el)
    End Function

    Public Function GetSubLayerList(el As XmlElement) As XmlNodeList
        Return el.SelectNodes(XMLLayerTag)
    End Function

    ''' <summary>
    ''' The layer as a &lt;Layer&gt; element; the source file is written relative to the .rasmap
    ''' file when writeFilename is set.
    ''' </summary>
    Public Overridable Function XMLSave(doc As XmlDocument, writeFilename As Boolean) As XmlElement
        Dim el = doc.CreateElement(XMLLayerTag)
        el.SetAttribute("Name", Name)
        el.SetAttribute("Type", Me.GetType().Name)
        el.SetAttribute("Checked", Checked.ToString())
        If IsExpanded Then el.SetAttribute("Expanded", "True")
        If writeFilename AndAlso Not String.IsNullOrEmpty(_sourceFilename) AndAlso Not UsesParentSourceFilename Then
            el.SetAttribute("Filename", If(String.IsNullOrEmpty(SharedData.RasMapFilename), _sourceFilename, Utilities.Path.MakeRelative(_sourceFilename, SharedData.RasMapFilename)))
        End If
        XMLSaveMetadata(doc, el)
        XMLSaveChildren(doc, el)
        Return el
    End Function

    Public Sub XMLLoad(el As XmlElement)
        If el Is Nothing Then Return
        XMLLoadMetadata(el)
        XMLLoadChildren(el)
    End Sub

    Protected Overridable Sub XMLSaveMetadata(doc As XmlDocument, el As XmlElement)
    End Sub

    ''' <summary>
    ''' Reads the check state and expansion the base element holds.
    ''' </summary>
    Protected Overridable Sub XMLLoadMetadata(el As XmlElement)
        Checked = Utilities.XML.BooleanAttribute(el, "Checked", Checked)
        IsExpanded = Utilities.XML.BooleanAttribute(el, "Expanded", IsExpanded)
    End Sub

    Protected Overridable Sub XMLSaveChildren(doc As XmlDocument, el As XmlElement)
        For Each child In Nodes.OfType(Of Layer)()
            Dim childEl = child.XMLSave(doc, True)
            If childEl IsNot Nothing Then el.AppendChild(childEl)
        Next
    End Sub

    Protected Overridable Sub XMLLoadChildren(el As XmlElement)
        For Each childEl As XmlElement In GetSubLayerList(el)
            XMLLoadChild(childEl)
        Next
    End Sub

    ''' <summary>
    ''' Loads into an existing child of the same name, else adds a new layer made from the
    ''' element. False when neither works.
    ''' </summary>
    Protected Overridable Function XMLLoadChild(el As XmlElement) As Boolean
        If LoadXmlIntoExistingNodes(el, False) Then Return True
        Dim lyr = LoadLayer(el)
        If lyr Is Nothing Then Return False
        Nodes.Add(lyr)
        Return True
    End Function

    ''' <summary>
    ''' Hands the element to the child layer with its name (and type, when matchType is set).
    ''' </summary>
    Protected Function LoadXmlIntoExistingNodes(el As XmlElement, matchType As Boolean) As Boolean
        Dim name = GetLayerNameFromXML(el)
        For Each child In Nodes.OfType(Of Layer)()
            If child.Name = name AndAlso (Not matchType OrElse child.GetType().Name = GetTypeNameFromXML(el)) Then
                child.XMLLoad(el)
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The layers under a group element, made by their Type name; elements whose type is not a
    ''' layer of this library are skipped.
    ''' </summary>
    Public Shared Function LoadLayersNew(groupEl As XmlElement) As List(Of TreeNode)
        Dim result As New List(Of TreeNode)
        For Each el As XmlElement In groupEl.SelectNodes(XMLLayerTag)
            Dim lyr = LoadLayer(el)
            If lyr IsNot Nothing Then result.Add(lyr)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Constructs the layer named by the element's Type, with (Name, Filename) when the type has
    ''' such a constructor, else with no arguments, and loads the element into it.
    ''' </summary>
    Public Shared Function LoadLayer(el As XmlElement) As Layer
        Dim t = GetType(Layer).Assembly.GetType(GetType(Layer).Namespace & "." & GetTypeNameFromXML(el), False, True)
        If t Is Nothing OrElse Not GetType(Layer).IsAssignableFrom(t) OrElse t.IsAbstract Then Return Nothing
        Dim name = GetLayerNameFromXML(el)
        Dim filename = el.GetAttribute("Filename")
        If Not String.IsNullOrEmpty(filename) AndAlso Not IO.Path.IsPathRooted(filename) AndAlso Not String.IsNullOrEmpty(SharedData.RasMapFilename) Then
            filename = Utilities.Path.MakeAbsolute(filename, SharedData.RasMapFilename)
        End If
        Dim lyr As Layer = Nothing
        Try
            Dim ctor2 = t.GetConstructor({GetType(String), GetType(String)})
            If ctor2 IsNot Nothing Then
                lyr = DirectCast(ctor2.Invoke({name, filename}), Layer)
            Else
                Dim ctor0 = t.GetConstructor(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, Type.EmptyTypes, Nothing)
                If ctor0 Is Nothing Then Return Nothing
                lyr = DirectCast(ctor0.Invoke({}), Layer)
                lyr.SetDisplayName(name)
                lyr._sourceFilename = If(filename, "")
            End If
            lyr.XMLLoad(el)
        Catch ex As Exception
            Return Nothing
        End Try
        Return lyr
    End Function
#End Region

    ''' <summary>
    ''' A layer's file is missing parts it needs or holds them malformed.
    ''' </summary>
    Public Class BadFileException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Class
