' Builds the in-memory layer tree for a RAS geometry, either from a geometry file or from a
' results object, and offers a text summary, creation of a blank geometry file, and restoration of
' saved layer settings from XML. Each constructor that takes a source calls CompleteLoadingLayer,
' which clears Nodes, Layers and Groups, reads parameters, then runs section builders that create
' each layer and register it both in the flat Layers list and under a parent in the Nodes tree.
' The intersection data is built once the cross-section, river, bank, edge and flow-path layers
' exist. XMLLoadChildren makes sure that loading has happened, then matches saved Layer elements
' to the live layers by type name, then by layer name, then by parent identifiers. The shared
' constructor fixes the RenderRank order and fills the type-to-name map used in that matching.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

Imports Geospatial.GDALAssist
Imports H5Assist

Imports RasMapperLib.Mapping
Imports RasMapperLib.Mapping.RiverMapExtensions
Imports RasMapperLib.Structures

Imports Utility
Imports Utility.Extensions

Partial Public Class RASGeometry
    Inherits Layer
    Implements Utility.Systems.IStreamableObject

    ''' <summary>
    ''' Builds a multi-line report: file name, result flag and titles, then sections for rivers,
    ''' storage areas, meshes, boundary condition lines and structures, each separated by a blank
    ''' line. An empty section prints a placeholder such as "(No Rivers)" instead. River topology
    ''' comes from CreateRiverMap(True), while names, areas and counts are looked up by ID on the
    ''' River, StorageArea and D2FlowArea layers.
    ''' </summary>
    Public Function GetDetailedInfo() As String

        Dim sb As New StringBuilder

        sb.AppendLine(SourceFilename)
        sb.AppendLine("Is Result: " & IsResultFile.ToString)
        sb.AppendLine("Geometry Title = " & GeometryShortID())
        If IsResultFile Then
            sb.AppendLine("Plan Title = " & Results.PlanAttributes.PlanTitle)
        End If
        If IsResultFile Then
            sb.AppendLine("Plan Short ID = " & Results.PlanAttributes.PlanShortID)
        End If
        sb.AppendLine()

        '    •Rivers
        Dim riverMap As RiverMap = CreateRiverMap(True)

        If riverMap.Rivers.Count = 0 Then
            sb.AppendLine("(No Rivers)")
        Else
            For Each riverObj In riverMap.Rivers
                sb.AppendLine("River " & riverObj.Name.InSingleQuotes())
                sb.AppendLine("Length = " & riverObj.Length.ToString() & " " & SharedData.LengthUnits)
                '        •Reaches
                Dim reaches = riverObj.GetReachesUpstreamToDownstream()
                ' Reaches are in upstream-to-downstream order, so the upstream boundary comes from
                ' the first reach and the downstream boundary from the last. A river with a single
                ' reach reports both ends from that one reach, and a river with no reaches skips
                ' both.
                If Not reaches.IsNullOrEmpty Then
                    sb.AppendLine(vbTab & "Upstream Name: " & River.GetUpstreamName(reaches.First.ID))
                    sb.AppendLine(vbTab & "Upstream Type: " & River.GetUpstreamType(reaches.First.ID))
                End If
                ' Each reach line is followed by its cross-section count and the name of whatever
                ' lies downstream of that reach.
                For Each reach In reaches
                    sb.AppendLine(vbTab & "Reach " & reach.Name.InSingleQuotes())
                    '            •Cross-Sections
                    sb.AppendLine(vbTab & vbTab & reach.CrossSections.Count.ToString() & " Cross-Sections")
                    For Each crossSection In reach.CrossSections
                        '                •Bank Stations
                    Next
                    '            •Downstream Boundary
                    sb.AppendLine(vbTab & " " & River.GetDownstreamName(reach.ID))
                Next
                If Not reaches.IsNullOrEmpty Then
                    sb.AppendLine(vbTab & "Downstream Name: " & River.GetDownstreamName(reaches.Last.ID))
                    sb.AppendLine(vbTab & "Downstream Type: " & River.GetDownstreamType(reaches.Last.ID))
                End If
            Next
        End If
        sb.AppendLine()

        '    •Storage Areas
        If riverMap.StorageAreas.Count = 0 Then
            sb.AppendLine("(No Storage Areas)")
        Else
            For Each stoAreaObj In riverMap.StorageAreas
                sb.AppendLine("Storage Area: " & stoAreaObj.Name.InSingleQuotes)
                ' The polygon area is rounded to a whole number and labelled with "sq-" plus the
                ' short unit. With ft units, an area of 1234.6 prints as "1235 sq-ft".
                sb.AppendLine(vbTab & Math.Round(StorageArea.Polygon(stoAreaObj.ID).Area).ToString & " sq-" & SharedData.ShortLengthUnits)
                sb.AppendLine(vbTab & Math.Round(CDbl(StorageArea.MinElevation(stoAreaObj.ID))).ToString & " " & SharedData.ShortLengthUnits & " min-elev")
                ' The null-conditional makes a missing curve produce an empty count, so the line
                ' then reads only " pts in Vol-Elev curve." after the tab.
                sb.AppendLine(vbTab & StorageArea.GetVolumeElevationCurve(stoAreaObj.ID)?.Count.ToString() & " pts in Vol-Elev curve.")
            Next
        End If
        sb.AppendLine()

        '    •Meshes
        If riverMap.Meshes.Count = 0 Then
            sb.AppendLine("(No Meshes)")
        Else
            sb.AppendLine("Meshes")
            For Each meshObj In riverMap.Meshes
                sb.AppendLine(vbTab & "Mesh: " & meshObj.Name.InSingleQuotes())
                sb.AppendLine(vbTab & vbTab & meshObj.NonVirtualCellCount.ToString & " cells (non-virtual)")
                sb.AppendLine(vbTab & vbTab & meshObj.FaceCount.ToString & " faces")
                sb.AppendLine(vbTab & vbTab & meshObj.FacePointCount.ToString & " face-points (nodes)")
                ' Mesh area is the area of the perimeter polygon from D2FlowArea, rounded the same
                ' way as the storage area figures.
                sb.AppendLine(vbTab & vbTab & Math.Round(D2FlowArea.Mesh(meshObj.ID).Perimeter.Area).ToString & " sq-" & SharedData.ShortLengthUnits)
                ' If ContainsCurrentTables returns Nothing, the whole chain yields Nothing and the
                ' label is followed by an empty string.
                sb.AppendLine(vbTab & vbTab & "Property Tables: " & D2FlowArea.ContainsCurrentTables(meshObj.ID)?.Message.InSingleQuotes)
            Next
        End If
        sb.AppendLine()

        '    •Boundary Conditions
        If BoundaryConditionLines.FeatureCount = 0 Then
            sb.AppendLine("(No BC Lines)")
        Else
            sb.AppendLine("BC Lines")
            ' Boundary condition lines are listed straight from the layer by feature index 0 to
            ' FeatureCount-1, not through the river map.
            For i = 0 To BoundaryConditionLines.FeatureCount - 1
                sb.AppendLine(vbTab & BoundaryConditionLines.GetFeatureName(i))
            Next
        End If
        sb.AppendLine()

        '    •Structures
        If Structures.FeatureCount = 0 Then
            sb.AppendLine("(No Structures)")
        Else
            'groups
            sb.AppendLine("Structures")
            For sIndex = 0 To Structures.FeatureCount - 1
                Dim sName = Structures.GetFeatureName(sIndex)
                sb.AppendLine(vbTab & sName)
                ' Culvert groups are found by structure index, and barrels by group index, so the
                ' output nests structure, then group, then barrel. Gate groups and openings below
                ' follow the same two-level lookup.
                Dim structFids = CulvertGroups.FindElementsWithinStructure(sIndex)
                If structFids.IsNullOrEmpty Then
                    sb.AppendLine(vbTab & vbTab & "(No Culvert Groups)")
                Else
                    sb.AppendLine(vbTab & vbTab & "Culvert Groups " & structFids.Count.ToString.InParentheses())
                    'barrels
                    For Each oIndex In structFids
                        sb.AppendLine(vbTab & vbTab & "Group: " & CulvertGroups.GetFeatureName(oIndex).InSingleQuotes)
                        Dim culvertFids = CulvertBarrels.FindElementsWithinGroup(oIndex)
                        If culvertFids.IsNullOrEmpty Then
                            sb.AppendLine(vbTab & vbTab & "(No Culverts)")
                        Else
                            sb.AppendLine(vbTab & vbTab & vbTab & "Culvert Barrels " & culvertFids.Count.ToString.InParentheses())
                            'culverts
                            For Each culvertFID In culvertFids
                                sb.AppendLine(vbTab & vbTab & vbTab & "Barrel: " & CulvertBarrels.GetFeatureName(culvertFID).InSingleQuotes)
                            Next
                        End If
                    Next
                End If
                Dim gtStructFids = GateGroups.FindElementsWithinStructure(sIndex)
                If gtStructFids.IsNullOrEmpty Then
                    sb.AppendLine(vbTab & vbTab & "(No Gate Groups)")
                Else
                    sb.AppendLine(vbTab & vbTab & "Gate Groups " & gtStructFids.Count.ToString.InParentheses())
                    'openings
                    For Each oIndex In gtStructFids
                        sb.AppendLine(vbTab & vbTab & "Group: " & GateGroups.GetFeatureName(oIndex).InSingleQuotes)
                        Dim gtOpeningFids = GateOpenings.FindElementsWithinGroup(oIndex)
                        If gtOpeningFids.IsNullOrEmpty Then
                            sb.AppendLine(vbTab & vbTab & "(No Gates)")
                        Else
                            sb.AppendLine(vbTab & vbTab & vbTab & "Gate Openings " & gtOpeningFids.Count.ToString.InParentheses())
                            For Each gtOpeningFID In gtOpeningFids
                                sb.AppendLine(vbTab & vbTab & vbTab & "Opening: " & GateOpenings.GetFeatureName(gtOpeningFID).InSingleQuotes)
                            Next
                        End If
                    Next
                End If

            Next
        End If

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Runs once, before the type is first used. RenderRank fixes an order over the layer types.
    ''' The reflection scan adds every type in this assembly whose interfaces, including inherited
    ''' ones, contain IGeometryLayer, keyed to its own Type.Name.
    ''' </summary>
    Shared Sub New()
        RenderRank = New Type() {GetType(RASErrors), GetType(RASBoundaryConditionLines), GetType(BankStationLayer), GetType(RASJunction), GetType(RiverStations), GetType(RASEdgeLines), GetType(CulvertBarrelLayer), GetType(GateOpeningLayer), GetType(CulvertGroupLayer), GetType(GateGroupLayer), GetType(StructureLayer), GetType(RASXS), GetType(RASRiver), GetType(RASBankLines), GetType(FlowPaths), GetType(RasLandCoverRegions), GetType(MeshPointLayer), GetType(RASBreakLines), GetType(MeshRegionLayer), GetType(RASD2FlowArea), GetType(MeshPerimeterLayer), GetType(RASStorageArea), GetType(IneffectiveFlowAreaLayer), GetType(BlockedObstructionLayer), GetType(FinalNValueLayer), GetType(RASXSInterpolationSurface)}
        GeometryLayerNameMap = New Dictionary(Of Type, String)
        Dim allTypes As IEnumerable(Of Type) = Assembly.GetExecutingAssembly().GetTypes()
        For Each layerType In allTypes
            If layerType.GetInterfaces().Contains(GetType(IGeometryLayer)) Then
                GeometryLayerNameMap(layerType) = layerType.Name
            End If
        Next
    End Sub

    Public ReadOnly Property IsResultFile As Boolean
        Get
            Return _isResult
        End Get
    End Property

    Public Property Results As RASResults

    Public Overrides ReadOnly Property DefaultLayerName As String = sGeometry

    ''' <summary>
    ''' Performs no loading, so _layerLoaded stays False and the first XMLLoadChildren call builds
    ''' the layers.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The short geometry ID derived from the file name becomes the layer name passed to the base
    ''' class, then the full layer tree is built.
    ''' </summary>
    Public Sub New(filename As String)
        MyBase.New(GeometryShortID(filename), filename)
        CompleteLoadingLayer()
    End Sub

    ''' <summary>
    ''' Results is assigned before CompleteLoadingLayer runs, so it is already set while the section
    ''' builders create their layers.
    ''' </summary>
    Public Sub New(res As RASResults)
        MyBase.New("Geometry", res.SourceFilename)
        Results = res
        CompleteLoadingLayer()
    End Sub

    ''' <summary>
    ''' Refuses an existing path rather than overwriting it. It writes the root file type, version
    ''' and unit attributes and a Geometry group with version and title, then reopens the result
    ''' through the file constructor.
    ''' </summary>
    Public Shared Function CreateEmpty(filename As String, title As String, units As SharedData.EnumUnits) As RASGeometry
        If File.Exists(filename) Then
            Throw New Exception(filename & " already exists, please delete it before creating a new Geometry file with this name.")
        End If
        ' The Using block disposes the writer before New RASGeometry(filename) opens the same file
        ' for reading.
        Using writer As New H5Assist.VB.H5Writer(filename)
            writer.WriteAttribute(Of String)("/", "File Type", "GARNEMEX-RAS Geometry")
            writer.WriteAttribute(Of String)("/", "File Version", sRasVersionString)
            writer.WriteAttribute(Of String)("/", "Units System", SharedData.GetUnitSystemName(units))
            SharedData.UnitsSystem()
            writer.CreateGroup(sGeometry)
            writer.WriteAttribute(Of String)(sGeometry, "Version", sGeometryVersionString)
            writer.WriteAttribute(Of String)(sGeometry, "Title", title)
        End Using
        Return New RASGeometry(filename)
    End Function

    ''' <summary>
    ''' Saves every layer, then every group, with XMLSave(doc, False). Any element that comes back
    ''' as Nothing is skipped, and grp?. tolerates Nothing entries in Groups.
    ''' </summary>
    Protected Overrides Sub XMLSaveChildren(doc As XmlDocument, xmlEl As XmlElement)
        Dim layerEl As XmlElement
        For Each lyr In Layers
            layerEl = lyr.XMLSave(doc, False)
            If layerEl IsNot Nothing Then
                xmlEl.AppendChild(layerEl)
            End If
        Next
        For Each grp In Groups
            Dim groupEl As XmlElement = grp?.XMLSave(doc, False)
            If groupEl IsNot Nothing Then
                xmlEl.AppendChild(groupEl)
            End If
        Next
    End Sub

    Protected Overrides Sub XMLLoadChildren(xmlEl As XmlElement)
        ' "Layer" is a relative XPath, so only direct child elements named Layer are considered.
        Dim layerNodes As XmlNodeList = xmlEl.SelectNodes("Layer")
        ' Matching walks Layers and Groups, which are empty until CompleteLoadingLayer has run, so
        ' loading must come before PushGeometryLayerXML.
        If Not _layerLoaded Then
            CompleteLoadingLayer()
        End If
        PushGeometryLayerXML(layerNodes)
    End Sub

    ''' <summary>
    ''' For each live layer, picks the saved element to load. If exactly one element has the layer's
    ''' type, it is used regardless of name. Otherwise the candidates are narrowed by layer name,
    ''' and if several share the name, only a VirtualFeatureLayer is resolved further, by parent
    ''' identifiers. A layer with no match, or with an unresolved tie, keeps its current settings.
    ''' </summary>
    Private Sub PushGeometryLayerXML(layerXMLNodes As XmlNodeList)
        If layerXMLNodes IsNot Nothing Then
            For Each lyr In Layers
                Dim layerTypeName As String = ""
                ' The map holds Type.Name for IGeometryLayer types, so the fallback produces the
                ' same string for all other types.
                If Not GeometryLayerNameMap.TryGetValue(lyr.GetType(), layerTypeName) Then
                    layerTypeName = lyr.GetType().Name.ToString()
                End If
                ' The Type attribute is compared exactly, so a difference in case gives no match.
                Dim typeMatches As List(Of XmlElement) = layerXMLNodes.Cast(Of XmlElement)().Where(Function(el) el.GetAttribute("Type") = layerTypeName).ToList()
                If typeMatches.Count <> 0 Then
                    If typeMatches.Count = 1 Then
                        Dim match As XmlElement = typeMatches(0)
                        lyr.XMLLoad(match)
                    Else
                        Dim layerName As String = lyr.Name
                        Dim nameMatches As List(Of XmlElement) = typeMatches.Where(Function(el) Layer.GetLayerNameFromXML(el) = layerName).ToList()
                        If nameMatches.Count <> 0 Then
                            If nameMatches.Count = 1 Then
                                lyr.XMLLoad(nameMatches(0))
                            ElseIf TypeOf lyr Is VirtualFeatureLayer Then
                                For Each candidate In nameMatches
                                    ' The first candidate whose parent identifiers RoughlyEquals
                                    ' the layer's own is loaded, and the loop stops there.
                                    If VirtualFeatureLayer.GetParentIdentifierFromXML(candidate).RoughlyEquals(DirectCast(lyr, VirtualFeatureLayer).GetParentIdentifiers()) Then
                                        lyr.XMLLoad(candidate)
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            Next
            ' Groups match by name alone, case-insensitively, against every Layer element of any
            ' type. XMLLoad is called once for each matching element, in document order.
            For Each grp In Groups
                For Each node As XmlElement In layerXMLNodes
                    If Layer.GetLayerNameFromXML(node).ToLowerInvariant() = grp?.Name.ToLowerInvariant() Then
                        grp?.XMLLoad(node)
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Clearing first lets repeated calls rebuild the tree without duplicating entries. The order
    ''' of the builders sets the order of Layers, which is the order used for XML saving and
    ''' matching.
    ''' </summary>
    Private Sub CompleteLoadingLayer()
        Nodes.Clear()
        Layers.Clear()
        Groups.Clear()
        ReadParameters()
        CompleteLoading_1D()
        CompleteLoading_2D()
        CompleteLoading_Structures()
        CompleteLoading_BoundaryConditions()
        CompleteLoading_ReferenceGeometry()
        If SharedData.DebugMode Then
            CompleteLoading_PipeGeometry()
        End If
        CompleteLoading_NValues()
        CompleteLoading_Infiltration()
        CompleteLoading_Sediment()
        ' The errors layer is created after all other layers and added last, to both Layers and
        ' Nodes.
        _Errors = New RASErrors(Me)
        Layers.Add(Errors)
        Nodes.Add(Errors)
        ' XS, River, BankLines, EdgeLines and FlowPathLines are assigned in CompleteLoading_1D, so
        ' these pairings must stay after the builders or they would receive Nothing.
        _XSsIntersectsRivers = New XSLSIntersectionData(XS, River)
        _StructuresIntersectsRivers = New XSLSIntersectionData(Structures, River)
        _XSsIntersectsBanks = New XSLSIntersectionData(XS, BankLines)
        _XSsIntersectsEdges = New XSLSIntersectionData(XS, EdgeLines)
        _XSsIntersectsFlowPaths = New XSLSIntersectionData(XS, FlowPathLines)
        ' Marks the tree as built, so XMLLoadChildren does not rebuild it.
        _layerLoaded = True
    End Sub

    ''' <summary>
    ''' Every layer goes into Layers. In the Nodes tree, River parents junctions, banks, flow paths
    ''' and stationing, and XS parents ineffective areas, obstructions, edge lines and the
    ''' interpolation surface. River, XS and StorageArea sit at the top level.
    ''' </summary>
    Private Sub CompleteLoading_1D()
        _River = New RASRiver(Me)
        Layers.Add(River)
        _Junctions = New RASJunction(Me)
        Layers.Add(Junctions)
        _BankLines = New RASBankLines(Me)
        Layers.Add(BankLines)
        _FlowPathLines = New FlowPaths(Me)
        Layers.Add(FlowPathLines)
        Nodes.Add(River)
        River.Nodes.Add(Junctions)
        River.Nodes.Add(BankLines)
        River.Nodes.Add(FlowPathLines)
        _RiverStationing = New RiverStations(Me)
        River.Nodes.Add(RiverStationing)
        Layers.Add(RiverStationing)
        _XS = New RASXS(Me)
        Layers.Add(XS)
        _EdgeLines = New RASEdgeLines(Me)
        Layers.Add(EdgeLines)
        _XSInterpolationSurface = New RASXSInterpolationSurface(Me)
        Layers.Add(XSInterpolationSurface)
        Nodes.Add(XS)
        _IneffectiveFlowAreas = New IneffectiveFlowAreaLayer(Me)
        XS.Nodes.Add(IneffectiveFlowAreas)
        Layers.Add(IneffectiveFlowAreas)
        _BlockedObstructions = New BlockedObstructionLayer(Me)
        XS.Nodes.Add(BlockedObstructions)
        Layers.Add(BlockedObstructions)
        ' EdgeLines and XSInterpolationSurface were added to Layers earlier, but are attached
        ' under XS here, after XS itself has been placed in Nodes.
        XS.Nodes.Add(EdgeLines)
        XS.Nodes.Add(XSInterpolationSurface)
        _StorageArea = New RASStorageArea(Me)
        Nodes.Add(StorageArea)
        Layers.Add(StorageArea)
    End Sub

    Private Sub CompleteLoading_2D()
        _D2FlowArea = New RASD2FlowArea(Me)
        Nodes.Add(D2FlowArea)
        Layers.Add(D2FlowArea)
        ' MeshPerimeterLayer is built from D2FlowArea rather than Me, so D2FlowArea must be
        ' created first.
        _MeshPerimeters = New MeshPerimeterLayer(D2FlowArea)
        D2FlowArea.Nodes.Add(MeshPerimeters)
        Layers.Add(MeshPerimeters)
        _MeshPoints = New MeshPointLayer(Me)
        D2FlowArea.Nodes.Add(MeshPoints)
        Layers.Add(MeshPoints)
        _BreakLines = New RASBreakLines(Me)
        D2FlowArea.Nodes.Add(BreakLines)
        Layers.Add(BreakLines)
        _MeshRegions = New MeshRegionLayer(Me)
        D2FlowArea.Nodes.Add(MeshRegions)
        Layers.Add(MeshRegions)
    End Sub

    ''' <summary>
    ''' The Manning's n group is registered in both Nodes and Groups, so PushGeometryLayerXML can
    ''' match it by name. Its children go into Layers only.
    ''' </summary>
    Private Sub CompleteLoading_NValues()
        _LandCoverRegions = New RasLandCoverRegions(Me)
        Dim nGroup As New InterpretationOverrideGroupLayer(Me, "Manning's n", _LandCoverRegions)
        Nodes.Add(nGroup)
        Groups.Add(nGroup)
        nGroup.Nodes.Add(LandCoverRegions)
        Layers.Add(LandCoverRegions)
        _LandCoverManningsN = New FinalNValueLayer(Me)
        nGroup.Nodes.Add(LandCoverManningsN)
        Layers.Add(LandCoverManningsN)
        ' The resampler is passed as a lambda, so NValueResampler is read whenever the rasterizer
        ' invokes it, not at construction.
        _NValueRasterizationLayer = New InterpretationRasterizerLayer("TEMP N-Value Rasterizer", Function() NValueResampler, Nothing, Nothing)
        nGroup.Nodes.Add(NValueRasterizationLayer)
        Layers.Add(NValueRasterizationLayer)
    End Sub

    Private Sub CompleteLoading_Infiltration()
        ' Both override layers share the name "Calibration Regions" and read their source layer
        ' through lambdas, so the current InfiltrationLayer and PercentImperviousLayer are used
        ' when evaluated.
        _InfiltrationOverrideRegions = New InterpretationOverrideLayer(Me, "Calibration Regions", "Infiltration", Function() InfiltrationLayer, Nothing, Nothing)
        _PercentImperviousOverrideRegions = New InterpretationOverrideLayer(Me, "Calibration Regions", "Percent Impervious", Function() PercentImperviousLayer, (New String() {"ManningsN"}).ToList(), Nothing)
        ' Each override layer gets its own group, registered in Nodes and Groups like the
        ' Manning's n group.
        Dim infiltrationGroup As New InterpretationOverrideGroupLayer(Me, "Infiltration", _InfiltrationOverrideRegions)
        Nodes.Add(infiltrationGroup)
        Groups.Add(infiltrationGroup)
        Dim imperviousGroup As New InterpretationOverrideGroupLayer(Me, "Percent Impervious", _PercentImperviousOverrideRegions)
        Nodes.Add(imperviousGroup)
        Groups.Add(imperviousGroup)
        infiltrationGroup.Nodes.Add(InfiltrationOverrideRegions)
        Layers.Add(InfiltrationOverrideRegions)
        ' Every rebuild creates new override layers, so the handler is attached to the fresh
        ' instance each time CompleteLoadingLayer runs.
        AddHandler InfiltrationOverrideRegions.OnDataChanged, AddressOf InfiltrationDataChanged
        ' The rasterizer is tied to the override layer it finalizes. Both rasterizers here are
        ' named "Final Values" and are kept apart in the tree by their parent group.
        _InfiltrationRasterizer = New InterpretationRasterizerLayer("Final Values", Function() InfiltrationResampler, _InfiltrationOverrideRegions, Nothing)
        infiltrationGroup.Nodes.Add(InfiltrationRasterizer)
        Layers.Add(InfiltrationRasterizer)
        imperviousGroup.Nodes.Add(PercentImperviousOverrideRegions)
        Layers.Add(PercentImperviousOverrideRegions)
        AddHandler PercentImperviousOverrideRegions.OnDataChanged, AddressOf PercentImperviousDataChanged
        _PercentImperviousRasterizer = New InterpretationRasterizerLayer("Final Values", Function() PercentImperviousResampler, _PercentImperviousOverrideRegions, "Percent Impervious")
        imperviousGroup.Nodes.Add(PercentImperviousRasterizer)
        Layers.Add(PercentImperviousRasterizer)
    End Sub

    Private Sub CompleteLoading_Sediment()
    End Sub

    ''' <summary>
    ''' Boundary condition lines and initial condition points are top-level nodes with no children.
    ''' </summary>
    Private Sub CompleteLoading_BoundaryConditions()
        _BoundaryConditionLines = New RASBoundaryConditionLines(Me)
        Nodes.Add(BoundaryConditionLines)
        Layers.Add(BoundaryConditionLines)
        _InitialConditionPoints = New RASInitialConditionsPoints(Me)
        Nodes.Add(InitialConditionPoints)
        Layers.Add(InitialConditionPoints)
    End Sub
End Class
