' Builds the map's layer tree from six groups, moves the project's RASMapper XML document in and
' out of that tree, and works out map extents from the layers in it. The constructor creates the
' groups, adds them to the TreeView and registers the instance in SharedData. Loading runs
' LoadRASMapFile, then XMLLoad, which fills each group through LoadGroup and then restores views,
' render mode and warp setting while DisablePlotLayers is held on. Saving runs GetRasMapFileDoc,
' which mirrors that layout through XMLSave and SaveGroup, and SaveRASMapFile then writes the
' result. The extent helpers share one recursive walk, TreeNodesExtent, over the tree.
Imports System.ComponentModel
Imports System.Math
Imports System.Xml
Imports Utility.DateAndTime
Imports Geospatial.GDALAssist
Imports Geospatial.Core

Partial Public Class RASMapper

    Public tvw As New TreeView()
    Const NearDistancePixelTolerance As Integer = 5
    Private Const DRAW_OVERLAY As Boolean = True
    Private Const RedrawDelayMS As Integer = 500
    Private Const TimeForUI As Integer = 20
    Private Const ConvolveRadius As Integer = 5

    Private _onscreenFrame As Boolean = True
    Private _hightlightDrawn As Boolean = False

    Private _consolidatePlotLayersCount As Integer = 0
    Private _plotLayerCalledWhileConsolidating As Boolean = False
    Public UseDirect2D As Boolean = False
    Private _formIsResizing As Boolean = False

    Private _mousewheelStretchRatio As Double = 1.0

#Region "Locks"
    Private _closingProject As Boolean = False
    Private _wasParticleTracing As Boolean = False
    Public Property DisablePlotLayers As Boolean = False
    Private _measureCheat As Boolean = False


#End Region
    Private _featuresGroup As FeaturesGroup
    Private _geometriesGroup As GeometriesGroup
    Private _eventsGroup As EventsGroup
    Private _resultsGroup As ResultsGroup
    Private _mapLayersGroup As MapLayersGroup
    Private _terrainsGroup As TerrainsGroup
    Private _extentDesired As Extent

    ''' <summary>
    ''' XMLLoad clears this before loading the groups, expands every node left in it once all groups
    ''' are loaded, then clears it again; nodes are expanded in stack order, last pushed first.
    ''' </summary>
    Private _treeNodesToExpand As New Stack(Of TreeNode)
    ''' <summary>
    ''' When set while the groups load, XMLLoad makes this the tree's selection and then resets it
    ''' to Nothing.
    ''' </summary>
    Private _treeNodeToSelect As TreeNode = Nothing
    Private _topTreeNode As TreeNode = Nothing
    Private _currentlySubscribedFeatureChangedLayer As FeatureLayer = Nothing
    Private _insertHere As String = ""
    Private _ignoreNextTvwCheck As Boolean = False

    Private _nodesRequestingRedraw As New Concurrent.ConcurrentBag(Of Layer)

    Private _prevTreeNodeSelection As TreeNode = Nothing
    Friend _cursorPoint As PointM
    Private _measurePoints As New PointMs()
    Private _measurePolyline As Polyline
    Private _refreshMeasureDrawLine As Boolean = False
    Private _undefinedPoint As Point = New Point(Int32.MaxValue, Int32.MaxValue)
    Private _selectionBox As Rectangle

    Private _zoomPreviousStack As New Stack(Of Extent)
    Private _zoomNextStack As New Stack(Of Extent)
    ''' <summary>
    ''' A list rather than a dictionary, so named views keep their order and a name may appear more
    ''' than once; XMLSave writes them in this order and XMLLoad rebuilds the list in document
    ''' order.
    ''' </summary>
    Private _views As New List(Of KeyValuePair(Of String, Extent))

    Private _lbFeatureNamesIdxToFID As New Dictionary(Of Integer, Integer)
    Private _fidToLbFeatureNamesIdx As New Dictionary(Of Integer, Integer)

    Private _userWantsStaticArrows As Boolean

    Private _watchesBarLastWidth As Integer
    Private _watchesBarLastHeight As Integer

    Private _animatingMaps As List(Of IAnimatingLayer)
    Private _maxAnimationProfile As Integer
    Private _wasAnimating As Boolean = False
    Private _animationIsPlaying As Boolean = False
    Private _bwAnimation As BackgroundWorker
    Private _userWantsParticles As Boolean
    Public Property AnimationDelayMS As Integer = 0

    ''' <summary>
    ''' Read through FeaturesGroup on each access, so it always returns whatever layer that group
    ''' holds at the time.
    ''' </summary>
    Private ReadOnly Property _profileLines As PolylineFeatureLayer
        Get
            Return Me.FeaturesGroup.ProfileLineLayer
        End Get
    End Property


#Region "New Terrain"
    ''' <summary>
    ''' The order of the Nodes.Add calls sets the tree's display order and matches the group order
    ''' used by XMLSave and XMLLoad. Assigning SharedData.RasMapper means the most recently
    ''' constructed instance replaces any earlier one there.
    ''' </summary>
    Public Sub New()

        ''Create the groups

        _featuresGroup = New FeaturesGroup()
        _geometriesGroup = New GeometriesGroup()
        _eventsGroup = New EventsGroup()
        _resultsGroup = New ResultsGroup()
        _mapLayersGroup = New MapLayersGroup()
        _terrainsGroup = New TerrainsGroup()

        ''Place groups in tree

        tvw.Nodes.Add(_featuresGroup)
        tvw.Nodes.Add(_geometriesGroup)
        tvw.Nodes.Add(_eventsGroup)
        tvw.Nodes.Add(_resultsGroup)
        tvw.Nodes.Add(_mapLayersGroup)
        tvw.Nodes.Add(_terrainsGroup)

        ''Update some common connectors
        SharedData.RasMapper = Me

    End Sub

    ''' <summary>
    ''' Chains to New() first so the groups exist before loading; if the file does not exist, the
    ''' instance stays empty and no error is raised.
    ''' </summary>
    Public Sub New(ByVal rasmapFile As String)
        Me.New()

        If IO.File.Exists(rasmapFile) Then
            RasMapperCom.LoadRasMap(rasmapFile, "")
        End If
    End Sub

#End Region

    Private Function FullTreeNodesExtent() As Extent
        Return FullTreeNodesExtent(tvw.Nodes)
    End Function

    ''' <summary>
    ''' Counts every layer and descends into every node, whether checked or not. Returns Nothing
    ''' when no layer has a finite extent.
    ''' </summary>
    Private Function FullTreeNodesExtent(nodes As TreeNodeCollection) As Extent
        Dim curExtent As Extent = Nothing
        TreeNodesExtent(nodes, Function(lyr As Layer) True, Function(tn As TreeNode) True, curExtent)
        Return curExtent
    End Function
    ''' <summary>
    ''' Counts only checked layers and descends only into checked nodes, so a checked layer under an
    ''' unchecked parent is left out.
    ''' </summary>
    Private Function CheckedTreeNodesExtent(nodes As TreeNodeCollection) As Extent
        Dim curExtent As Extent = Nothing
        TreeNodesExtent(nodes, Function(ByVal lyr As Layer) lyr.Checked, Function(ByVal tn As TreeNode) tn.Checked, curExtent)
        Return curExtent
    End Function
    ''' <summary>
    ''' Depth-first walk that builds up curExtent by reference; callers pass Nothing, and it stays
    ''' Nothing when no layer qualifies. The choice to recurse is separate from the choice to
    ''' include, so the children of a WMS or excluded layer are still searched when shouldRecurse
    ''' allows.
    ''' </summary>
    Private Sub TreeNodesExtent(ByVal searchNodes As TreeNodeCollection, ByVal includeInExtent As Func(Of Layer, Boolean), ByVal shouldRecurse As Func(Of TreeNode, Boolean), ByRef curExtent As Extent)

        For Each tn As TreeNode In searchNodes
            If TypeOf tn Is Layer AndAlso Not TypeOf tn Is WMSLayer AndAlso includeInExtent(TryCast(tn, Layer)) Then ''Ignoring WMS for zooming purposes
                Dim ext As Extent = CType(tn, Layer).Extent
                ' Layers with no extent or a non-finite one are kept out of the union.
                If ext IsNot Nothing AndAlso ext.IsFinite Then
                    curExtent = Extent.Union(curExtent, ext)
                End If
            End If
            If (shouldRecurse(tn)) Then
                TreeNodesExtent(tn.Nodes, includeInExtent, shouldRecurse, curExtent)
            End If

        Next


    End Sub

#Region "Project and Configuration File Methods"
    ''' <summary>
    ''' Does nothing unless the file named in SharedData exists and its document has already been
    ''' read into SharedData.
    ''' </summary>
    Public Sub LoadRASMapFile()
        If IO.File.Exists(SharedData.RasMapFilename) AndAlso SharedData.RasMapDoc IsNot Nothing Then
            LoadRASMapFile(SharedData.RasMapDoc, SharedData.RasMapFilename)
        End If
    End Sub

    Private _rasmapFilenameLoaded As String = ""
    Public ReadOnly Property RasmapFilenameLoaded As String
        Get
            Return _rasmapFilenameLoaded
        End Get
    End Property
    ''' <summary>
    ''' Loads the RASMapper information doc into the RASMapper portion of the user interface
    ''' </summary>
    ''' <param name="doc">The RASMapper information</param>
    ''' <remarks></remarks>
    Public Sub LoadRASMapFile(ByVal doc As XmlDocument, ByVal rasmapFilename As String)

        ''if there is nothing to load then return
        If doc Is Nothing Then Return
        ' Recorded before the root element is checked, so a document without a RASMapper root
        ' still updates RasmapFilenameLoaded.
        _rasmapFilenameLoaded = rasmapFilename
        Dim rootNode As XmlNode
        Dim rasMapperVersion As String
        rootNode = doc.SelectSingleNode("RASMapper")
        If rootNode Is Nothing Then Return


        Try
            Dim temp As XmlNode
            temp = rootNode.SelectSingleNode("RASProjectionFilename")
            If temp IsNot Nothing Then
                ' Resolved against SharedData.RasMapFilename, not the rasmapFilename argument;
                ' this mirrors MakeRelative in GetRasMapFileDoc. When the element is absent,
                ' SharedData.SRSFilename keeps its current value.
                SharedData.SRSFilename = Utilities.Path.MakeAbsolute(Utilities.XML.StringAttribute(temp, "Filename", ""), SharedData.RasMapFilename)
            End If

            rasMapperVersion = Utilities.XML.GetTextElementText(rootNode, "Version") ''ver 2.0
            If rasMapperVersion <> "" Then
                Dim versionParts As String() = rasMapperVersion.Split(CChar("."))
                ' With three parts, a part that is not an integer makes Integer.Parse throw, and
                ' the Catch below handles it. A version such as "2.0" has two parts and skips
                ' parsing.
                If versionParts.Count = 3 Then
                    Dim major As Integer = Integer.Parse(versionParts(0))
                    Dim minor As Integer = Integer.Parse(versionParts(1))
                    Dim dot As Integer = Integer.Parse(versionParts(2))
                End If
            End If

            XMLLoad(rootNode)
            Dim lastNode = rootNode.SelectSingleNode("SedimentPlotFavorites")
        Catch ex As Exception
            ' The exception is logged and then rethrown unchanged, so callers still see the
            ' original error and stack.
            StatusMessageAdd("Error reading RASMap file: " & SharedData.RasMapFilename)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' saves the RASMapper information
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SaveRASMapFile()
        ' The document is built before any file is touched, so a failure while building leaves the
        ' existing project file in place.
        Dim doc As XmlDocument
        doc = GetRasMapFileDoc()
        Dim backupName As String
        backupName = SharedData.BackupRasMapFilename

        ' The current file is moved to the backup name; an existing backup is deleted first
        ' because File.Move fails when the destination exists. Until doc.Save succeeds, the
        ' project exists only under the backup name.
        If IO.File.Exists(SharedData.RasMapFilename) Then ''we already have a file so we back it up
            If Not IO.File.Exists(backupName) Then
                IO.File.Move(SharedData.RasMapFilename, backupName)
            Else
                Dim updatedFile As New IO.FileInfo(SharedData.RasMapFilename)
                Dim backupFile As New IO.FileInfo(backupName)
                IO.File.Delete(backupName)
                IO.File.Move(SharedData.RasMapFilename, backupName)
            End If
        End If
        doc.Save(SharedData.RasMapFilename)
    End Sub

    Public Function GetRasMapFileDoc() As XmlDocument
        Dim xmlDoc As New XmlDocument

        Dim nodeRASMapper As XmlNode = xmlDoc.CreateElement("RASMapper")
        xmlDoc.AppendChild(nodeRASMapper)
        ' Written as three dot-separated parts, the form LoadRASMapFile splits and parses.
        Dim mapperVersion As String = "2.0.0"
        Utilities.XML.AddTextElement(xmlDoc, nodeRASMapper, "Version", mapperVersion)

        ' Left out when no projection file is set, and loading then leaves SharedData.SRSFilename
        ' alone.
        If SharedData.SRSFilename <> "" Then
            Dim srsNode As XmlElement = xmlDoc.CreateElement("RASProjectionFilename")
            Dim srsFile As String = Utilities.Path.MakeRelative(SharedData.SRSFilename, SharedData.RasMapFilename)
            srsNode.SetAttribute("Filename", srsFile)
            nodeRASMapper.AppendChild(srsNode)
        End If


        XMLSave(xmlDoc, nodeRASMapper)


        Return xmlDoc

    End Function
    ''' <summary>
    ''' Groups are written in the same order LoadGroup reads them. View coordinates use
    ''' Double.ToString under the current culture.
    ''' </summary>
    Private Sub XMLSave(ByVal doc As XmlDocument, ByVal node As XmlNode)

        SaveGroup(_featuresGroup, doc, node)
        SaveGroup(_geometriesGroup, doc, node)
        SaveGroup(_eventsGroup, doc, node)
        SaveGroup(_resultsGroup, doc, node)
        SaveGroup(_mapLayersGroup, doc, node)
        SaveGroup(_terrainsGroup, doc, node)


        If _extentDesired IsNot Nothing Then
            Dim currentView As XmlNode = doc.CreateElement("CurrentView")
            node.AppendChild(currentView)
            _extentDesired.XMLSave(doc, currentView)
        End If

        If _views.Count > 0 Then
            Dim namedViews As XmlNode = doc.CreateElement("NamedViews")
            node.AppendChild(namedViews)
            For Each kvp As KeyValuePair(Of String, Extent) In _views
                Dim namedView As XmlElement = doc.CreateElement("NamedView")
                namedViews.AppendChild(namedView)
                namedView.SetAttribute("Name", kvp.Key.ToString)
                namedView.SetAttribute("MinX", kvp.Value.MinX.ToString)
                namedView.SetAttribute("MaxX", kvp.Value.MaxX.ToString)
                namedView.SetAttribute("MinY", kvp.Value.MinY.ToString)
                namedView.SetAttribute("MaxY", kvp.Value.MaxY.ToString)
            Next
        End If



        ' Written as an empty element with no children or attributes.
        Dim velishNode As XmlElement = doc.CreateElement("VelocitySettings")
        node.AppendChild(velishNode)


        Utilities.XML.AddTextElement(doc, node, "Units", SharedData.UnitsSystem())

        Dim renderMode As String

        renderMode = ""
        ' Horizontal is checked before sloping, and any other state is saved as "hybrid". On load,
        ' any unrecognized or missing value also becomes hybrid.
        If SharedData.IsHorizontalRenderingMode() = True Then
            renderMode = "horizontal"
        ElseIf SharedData.IsSlopingRenderingMode() = True Then
            renderMode = "sloping"
        Else
            renderMode = "hybrid"
        End If

        Utilities.XML.AddTextElement(doc, node, "RenderMode", renderMode)

        Utilities.XML.AddTextElement(doc, node, "MarksWarpMethod", SharedData.UseMarksNewWarpMethod.ToString)

        SharedData.SaveCurrentSettingsToXML(doc, node)

    End Sub

    ''' <summary>
    ''' Load the RASMapper information from XML into the RASMapper portion of the GUI
    ''' </summary>
    ''' <param name="node">The xmlnode that holds the RASMapper informaiton</param>
    ''' <remarks></remarks>
    Private Sub XMLLoad(ByVal node As XmlNode)
        ' Held on for the whole load; the Finally block turns it off again even when a group or
        ' view fails to load.
        DisablePlotLayers = True
        Try
        _treeNodesToExpand.Clear()
        _treeNodeToSelect = Nothing
        _topTreeNode = Nothing

        LoadGroup(_featuresGroup, node)

        LoadGroup(_geometriesGroup, node)

        LoadGroup(_eventsGroup, node)

        LoadGroup(_resultsGroup, node)

        LoadGroup(_mapLayersGroup, node)

        LoadGroup(_terrainsGroup, node)



        ' Expansion waits until all six groups are filled, so the queued nodes are already in the
        ' tree.
        For Each tn As TreeNode In _treeNodesToExpand
            tn.Expand()
        Next
        _treeNodesToExpand.Clear()
        If _treeNodeToSelect IsNot Nothing Then
            tvw.SelectedNode = _treeNodeToSelect
        End If
        _treeNodeToSelect = Nothing
        ' Scrolls the tree so the Features group, the first node added, is at the top.
        tvw.TopNode = CType(_featuresGroup, TreeNode)
        Dim namedViews As XmlNodeList = node.SelectNodes("NamedViews/NamedView")
        ' Named views are read under the current culture, the one XMLSave writes them in.
        ' CurrentView is there only when a desired extent was saved.
        _views.Clear()
        For Each namedView As XmlElement In namedViews
            _views.Add(New KeyValuePair(Of String, Extent)(namedView.GetAttribute("Name"), New Extent(CDbl(namedView.GetAttribute("MaxX")), CDbl(namedView.GetAttribute("MinX")), CDbl(namedView.GetAttribute("MaxY")), CDbl(namedView.GetAttribute("MinY")))))
        Next
        Dim currentView As XmlNode = node.SelectSingleNode("CurrentView")
        ' Resetting to Nothing when CurrentView is absent keeps a previous project's view from
        ' carrying over.
        _extentDesired = If(currentView Is Nothing, Nothing, Extent.XMLLoad(currentView))


        ''Profile Lines (Sedimentation)
        Dim plInGroup As XmlNodeList = node.SelectNodes("ProfileLines/ProfileLine")

        Dim nPLMoved As Integer = 0
        If nPLMoved > 0 Then
            SharedData.ReportMessageGreen(nPLMoved.ToString & " Profile Lines migrated to Profile Lines under the Features group", False, False)
        End If
        ' Uses the profile line layer the Features group holds after its load; AfterLoad's
        ' EnsureProfileLinesLayer call comes only after XMLLoad.
        _profileLines.SaveFeatureTable()

        Dim renderMode As String = Utilities.XML.StringTextElement(node, "RenderMode")
        If renderMode = "horizontal" Then
            SharedData.SetHorizontalRenderingMode()
        ElseIf renderMode = "sloping" Then
            SharedData.SetSlopingRenderingMode()
        Else : SharedData.SetHybridRenderingMode()
        End If

        ' Case-insensitive, so "True" as written by Boolean.ToString in XMLSave turns the setting
        ' on; any other text turns it off.
        If Utilities.XML.StringTextElement(node, "MarksWarpMethod").ToLowerInvariant = "true" Then
            SharedData.UseMarksNewWarpMethod = True
        Else
            SharedData.UseMarksNewWarpMethod = False
        End If

        Finally
            DisablePlotLayers = False
        End Try

    End Sub

    ''' <summary>
    ''' Kept apart from XMLLoad; it has to be called after loading for the Features group to ensure
    ''' its profile line layer.
    ''' </summary>
    Public Sub AfterLoad()
        FeaturesGroup.EnsureProfileLinesLayer()
    End Sub

    ''' <summary>
    ''' Group state goes on the group element, then each direct child is cast to Layer and saved; a
    ''' child that is not a Layer fails the cast. Layers whose XMLSave returns Nothing are left out
    ''' of the file.
    ''' </summary>
    Private Sub SaveGroup(ByVal group As BaseGroup, ByVal doc As XmlDocument, ByVal xmlnode As XmlNode)
        Dim groupXml As XmlNode = doc.CreateElement(group.XMLNodeName)
        xmlnode.AppendChild(groupXml)
        group.SaveTreeNodeState(CType(groupXml, XmlElement))
        For Each tn As TreeNode In group.Nodes
            Dim nodeXml As XmlElement = CType(tn, Layer).XMLSave(doc, True)
            If nodeXml IsNot Nothing Then groupXml.AppendChild(nodeXml)
        Next
    End Sub

    ''' <summary>
    ''' Loaded layers are appended to the group's existing nodes, not put in their place.
    ''' LoadCompleted runs even when the document has no element for this group.
    ''' </summary>
    Private Sub LoadGroup(ByVal group As BaseGroup, ByVal xmlnode As XmlNode)
        Dim groupXml As XmlNode = xmlnode.SelectSingleNode(group.XMLNodeName)
        If groupXml IsNot Nothing Then
            group.LoadTreeNodeState(CType(groupXml, XmlElement))
            group.Nodes.AddRange(Layer.LoadLayersNew(CType(groupXml, XmlElement)).ToArray)
        End If
        group.LoadCompleted()
    End Sub

    ''' <summary>
    ''' Layers with an empty or missing name are skipped together with their whole subtree. Named
    ''' layers are saved depth-first, each child under its parent's element.
    ''' </summary>
    Private Sub SaveLayers(ByVal parentNode As TreeNode, ByVal doc As XmlDocument, ByVal xmlnode As XmlNode)
        For Each node As Layer In parentNode.Nodes
            If Not String.IsNullOrEmpty(node.Name) Then
                Dim nodeXml As XmlElement = node.XMLSave(doc, True)
                If nodeXml IsNot Nothing Then xmlnode.AppendChild(nodeXml)
                SaveLayers(node, doc, nodeXml)
            End If
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Recomputed from the Geometries group's current layers each time it is read; Nothing when
    ''' none has a finite extent.
    ''' </summary>
    Public ReadOnly Property GeometriesExtent As Extent
        Get
            Return FullTreeNodesExtent(Me.GeometriesGroup.Nodes)
        End Get
    End Property
    Public ReadOnly Property TerrainsExtent As Extent
        Get
            Return FullTreeNodesExtent(Me.TerrainsGroup.Nodes)
        End Get
    End Property

    Public ReadOnly Property FeaturesGroup As FeaturesGroup
        Get
            Return _featuresGroup
        End Get
    End Property

    Public ReadOnly Property GeometriesGroup As GeometriesGroup
        Get
            Return _geometriesGroup
        End Get
    End Property
    Public ReadOnly Property EventsGroup As EventsGroup
        Get
            Return _eventsGroup
        End Get
    End Property
    Public ReadOnly Property ResultsGroup As ResultsGroup
        Get
            Return _resultsGroup
        End Get
    End Property
    Public ReadOnly Property MapLayersGroup As MapLayersGroup
        Get
            Return _mapLayersGroup
        End Get
    End Property
    Public ReadOnly Property TerrainsGroup As TerrainsGroup
        Get
            Return _terrainsGroup
        End Get
    End Property

    Public Sub StatusMessageAdd(msg As String)
    End Sub
    Public Sub StatusMessageAdd(msg As String, replacePRev As Boolean)
    End Sub

End Class
