' Builds the structure, reference-geometry and pipe layers of a geometry, keeps the geometry group
' of its HDF source file in sync with cached fields, and derives extents, tolerances and map-pixel
' lookups from the loaded layers. ReadParameters opens the file, records its date, reads the unit
' flag and terrain attributes and loads the four land-cover associations. It must run after
' InitializeAssociations has created those association objects. Refresh and
' EnsureDataMatchesCurrentFileData use the recorded date to decide when to reread and when to drop
' the cached feature tables. WriteParameters writes the same attributes back. Several values are
' computed lazily and then cached in fields: the extent, the nominal length, the XY tolerance and
' the map pixels.
Imports System.ComponentModel
Imports System.IO
Imports H5Assist.VB
Imports Ras.Mapper.Extensions
Imports RasMapperLib.Utilities
Imports Utility.Extensions
Imports PathUtil = RasMapperLib.Utilities.Path

Partial Public Class RASGeometry

    '''<remarks>Infrastructure</remarks>
    Private Sub CompleteLoading_Structures()
        ''Structures---------------------------
        _Structures = New StructureLayer(Me)
        ' The time-series and rating-curve outlets go into Layers and OnlyDataLayers but get no
        ' tree node of their own; they act as shared source tables for the per-structure virtual
        ' layers built below.
        _StructureTimeSeries = New TimeSeriesOutlet(Me)
        Layers.Add(StructureTimeSeries)
        OnlyDataLayers.Add(StructureTimeSeries)
        _StructureRatingCurves = New RatingCurveOutlet(Me)
        Layers.Add(StructureRatingCurves)
        OnlyDataLayers.Add(StructureRatingCurves)

        ' These culvert and gate tables are created once and reused as the source of every bridge,
        ' inline, lateral and 2D-connection virtual layer, so they must exist before any of those
        ' constructors run.
        _CulvertGroups = New CulvertGroupLayer(Me)
        Layers.Add(CulvertGroups)
        OnlyDataLayers.Add(CulvertGroups)
        _CulvertBarrels = New CulvertBarrelLayer(Me)
        Layers.Add(CulvertBarrels)
        OnlyDataLayers.Add(CulvertBarrels)
        _GateGroups = New GateGroupLayer(Me)
        Layers.Add(GateGroups)
        OnlyDataLayers.Add(GateGroups)
        _GateOpenings = New GateOpeningLayer(Me)
        Layers.Add(GateOpenings)
        OnlyDataLayers.Add(GateOpenings)
        ' The typed structure layers take Structures as their parent instead of Me, which is why
        ' the StructureLayer is created at the start of this method.
        _BridgesCulverts = New BridgesCulvertsLayer(Structures)
        Nodes.Add(BridgesCulverts)
        Layers.Add(BridgesCulverts)
        ' Decides whether a child row (culvert, gate, curve or series) is kept, based on its
        ' parent structure. An index of -1 or one at or past FeatureCount returns True, so
        ' unlinked rows are kept; for example index 5 with 3 structures gives True. Otherwise the
        ' parent's row goes to the FeatureRowFilter of the layer that matches structType, and an
        ' unmatched type gives False. The lambda reads the layer properties only when it is
        ' called, so it can be defined before InlineStructures, LateralStructures and
        ' SA2DStructures are assigned further down.
        Dim structureFilter =
            Function(structureIdx As Integer, structType As StructureLayer.StructureType) As Boolean
                If structureIdx = -1 OrElse structureIdx >= Structures.FeatureCount() Then Return True
                Dim row = Structures.FeatureRow(structureIdx)
                If structType = StructureLayer.StructureType.Connection Then
                    Return SA2DStructures.FeatureRowFilter(row)
                ElseIf structType = StructureLayer.StructureType.Inline Then
                    Return InlineStructures.FeatureRowFilter(row)
                ElseIf structType = StructureLayer.StructureType.Lateral Then
                    Return LateralStructures.FeatureRowFilter(row)
                ElseIf structType = StructureLayer.StructureType.Bridge Then
                    Return BridgesCulverts.FeatureRowFilter(row)
                End If
                Return False
            End Function

        ' Each virtual layer wraps a shared source table. It passes the parent's count attribute
        ' name and a row filter that reads the parent's link-index column and asks structureFilter
        ' with the parent's type.
        _BridgesCulvertsCulvertGroups = New VirtualGeometryFeatureLayer(
            CulvertGroups, BridgesCulverts.CountAttributeName,
            Function(row As DataRow) structureFilter(row.GetValue(Of Integer)(BridgesCulverts.LinkIdxAttributeName), StructureLayer.StructureType.Bridge))
        Layers.Add(_BridgesCulvertsCulvertGroups)
        _BridgesCulvertsCulvertBarrels = New VirtualGeometryFeatureLayer(
            CulvertBarrels, BridgesCulverts.CountAttributeName,
            Function(row As DataRow) structureFilter(row.GetValue(Of Integer)(BridgesCulverts.LinkIdxAttributeName), StructureLayer.StructureType.Bridge))
        ' Only the barrels are nested under the bridge node in the tree; the virtual culvert-group
        ' layer is reachable only through Layers.
        BridgesCulverts.Nodes.Add(BridgesCulvertsCulvertBarrels)
        Layers.Add(_BridgesCulvertsCulvertBarrels)

        ' The inline, lateral and 2D-connection blocks repeat one pattern. Gate groups and culvert
        ' groups go only into Layers, while gate openings, culvert barrels, rating curves and flow
        ' time series are also nested under the parent node.
        _InlineStructures = New InlineStructureLayer(Structures)
        Nodes.Add(InlineStructures)
        Layers.Add(InlineStructures)
        _InlineGateGroups = New VirtualGeometryFeatureLayer(
            GateGroups, InlineStructures.CountAttributeName,
            Function(row As DataRow) structureFilter(row.GetValue(Of Integer)(InlineStructures.LinkIdxAttributeName), StructureLayer.StructureType.Inline))
        Layers.Add(_InlineGateGroups)
        _InlineGateOpenings = New VirtualGeometryFeatureLayer(
            GateOpenings, InlineStructures.CountAttributeName,
            Function(row As DataRow) structureFilter(row.GetValue(Of Integer)(InlineStructures.LinkIdxAttributeName), StructureLayer.StructureType.Inline))
        InlineStructures.Nodes.Add(_InlineGateOpenings)
        Layers.Add(_InlineGateOpenings)
        _InlineCulvertGroups = New VirtualGeometryFeatureLayer(
            CulvertGroups, InlineStructures.CountAttributeName,
            Function(row As DataRow) structureFilter(row.GetValue(Of Integer)(InlineStructures.LinkIdxAttributeName), StructureLayer.StructureType.Inline))
        Layers.Add(_InlineCulvertGroups)
        _InlineCulvertBarrels = New VirtualGeometryFeatureLayer(
            CulvertBarrels, InlineStructures.CountAttributeName,
            Function(row As DataRow) structureFilter(row.GetValue(Of Integer)(InlineStructures.LinkIdxAttributeName), StructureLayer.StructureType.Inline))
        InlineStructures.Nodes.Add(_InlineCulvertBarrels)
        Layers.Add(_InlineCulvertBarrels)
        _InlineRatingCurves = New VirtualGeometryFeatureLayer(
            StructureRatingCurves, InlineStructures.CountAttributeName,
            Function(row As DataRow) structureFilter(row.GetValue(Of Integer)(InlineStructures.LinkIdxAttributeName), StructureLayer.StructureType.Inline))
        InlineStructures.Nodes.Add(_InlineRatingCurves)
        Layers.Add(_InlineRatingCurves)
        _InlineFlowTimeSeries = New VirtualGeometryFeatureLayer(
            StructureTimeSeries, InlineStructures.CountAttributeName,
            Function(row As DataRow) structureFilter(row.GetValue(Of Integer)(InlineStructures.LinkIdxAttributeName), StructureLayer.StructureType.Inline))
        InlineStructures.Nodes.Add(_InlineFlowTimeSeries)
        Layers.Add(_InlineFlowTimeSeries)

        ' Lateral children use StructureType.Lateral, which the filter routes to
        ' LateralStructures.FeatureRowFilter.
        _LateralStructures = New LateralStructureLayer(Structures)
        Nodes.Add(LateralStructures)
        Layers.Add(LateralStructures)
        _LateralGateGroups = New VirtualGeometryFeatureLayer(
            GateGroups, LateralStructures.CountAttributeName,
            Function(row As DataRow) structureFilter(row.GetValue(Of Integer)(LateralStructures.LinkIdxAttributeName), StructureLayer.StructureType.Lateral))
        Layers.Add(_LateralGateGroups)
        _LateralGateOpenings = New VirtualGeometryFeatureLayer(
            GateOpenings, LateralStructures.CountAttributeName,
            Function(row As DataRow) structureFilter(row.GetValue(Of Integer)(LateralStructures.LinkIdxAttributeName), StructureLayer.StructureType.Lateral))
        LateralStructures.Nodes.Add(_LateralGateOpenings)
        Layers.Add(_LateralGateOpenings)
        _LateralCulvertGroups = New VirtualGeometryFeatureLayer(
            CulvertGroups, LateralStructures.CountAttributeName,
            Function(row As DataRow) structureFilter(row.GetValue(Of Integer)(LateralStructures.LinkIdxAttributeName), StructureLayer.StructureType.Lateral))
        Layers.Add(_LateralCulvertGroups)
        _LateralCulvertBarrels = New VirtualGeometryFeatureLayer(
            CulvertBarrels, LateralStructures.CountAttributeName,
            Function(row As DataRow) structureFilter(row.GetValue(Of Integer)(LateralStructures.LinkIdxAttributeName), StructureLayer.StructureType.Lateral))
        LateralStructures.Nodes.Add(_LateralCulvertBarrels)
        Layers.Add(_LateralCulvertBarrels)
        _LateralRatingCurves = New VirtualGeometryFeatureLayer(
            StructureRatingCurves, LateralStructures.CountAttributeName,
            Function(row As DataRow) structureFilter(row.GetValue(Of Integer)(LateralStructures.LinkIdxAttributeName), StructureLayer.StructureType.Lateral))
        LateralStructures.Nodes.Add(_LateralRatingCurves)
        Layers.Add(_LateralRatingCurves)
        _LateralFlowTimeSeries = New VirtualGeometryFeatureLayer(
            StructureTimeSeries, LateralStructures.CountAttributeName,
            Function(row As DataRow) structureFilter(row.GetValue(Of Integer)(LateralStructures.LinkIdxAttributeName), StructureLayer.StructureType.Lateral))
        LateralStructures.Nodes.Add(_LateralFlowTimeSeries)
        Layers.Add(_LateralFlowTimeSeries)

        ' 2D connections use StructureType.Connection, which the filter routes to SA2DStructures.
        _SA2DStructures = New SA2DStructureLayer(Structures)
        Nodes.Add(SA2DStructures)
        Layers.Add(SA2DStructures)
        _SA2DGateGroups = New VirtualGeometryFeatureLayer(
            GateGroups, SA2DStructures.CountAttributeName,
            Function(row As DataRow) structureFilter(row.GetValue(Of Integer)(SA2DStructures.LinkIdxAttributeName), StructureLayer.StructureType.Connection))
        Layers.Add(_SA2DGateGroups)
        _SA2DGateOpenings = New VirtualGeometryFeatureLayer(
            GateOpenings, SA2DStructures.CountAttributeName,
            Function(row As DataRow) structureFilter(row.GetValue(Of Integer)(SA2DStructures.LinkIdxAttributeName), StructureLayer.StructureType.Connection))
        SA2DStructures.Nodes.Add(_SA2DGateOpenings)
        Layers.Add(_SA2DGateOpenings)
        _SA2DCulvertGroups = New VirtualGeometryFeatureLayer(
            CulvertGroups, SA2DStructures.CountAttributeName,
            Function(row As DataRow) structureFilter(row.GetValue(Of Integer)(SA2DStructures.LinkIdxAttributeName), StructureLayer.StructureType.Connection))
        Layers.Add(_SA2DCulvertGroups)
        _SA2DCulvertBarrels = New VirtualGeometryFeatureLayer(
            CulvertBarrels, SA2DStructures.CountAttributeName,
            Function(row As DataRow) structureFilter(row.GetValue(Of Integer)(SA2DStructures.LinkIdxAttributeName), StructureLayer.StructureType.Connection))
        SA2DStructures.Nodes.Add(_SA2DCulvertBarrels)
        Layers.Add(_SA2DCulvertBarrels)
        _SA2DRatingCurves = New VirtualGeometryFeatureLayer(
            StructureRatingCurves, SA2DStructures.CountAttributeName,
            Function(row As DataRow) structureFilter(row.GetValue(Of Integer)(SA2DStructures.LinkIdxAttributeName), StructureLayer.StructureType.Connection))
        SA2DStructures.Nodes.Add(_SA2DRatingCurves)
        Layers.Add(_SA2DRatingCurves)
        _SA2DFlowTimeSeries = New VirtualGeometryFeatureLayer(
            StructureTimeSeries, SA2DStructures.CountAttributeName,
            Function(row As DataRow) structureFilter(row.GetValue(Of Integer)(SA2DStructures.LinkIdxAttributeName), StructureLayer.StructureType.Connection))
        SA2DStructures.Nodes.Add(_SA2DFlowTimeSeries)
        Layers.Add(_SA2DFlowTimeSeries)

        ' The pump layers are built on Me rather than on Structures; pumps are nested under
        ' PumpStations, while PumpGroups appears only in Layers.
        _PumpStations = New PumpStationLayer(Me)
        Nodes.Add(PumpStations)
        Layers.Add(PumpStations)
        _PumpGroups = New PumpGroupLayer(Me)
        Layers.Add(PumpGroups)

        _Pumps = New PumpLayer(Me)
        PumpStations.Nodes.Add(Pumps)
        Layers.Add(Pumps)
        ''Structures---------------------------
        Layers.Add(Me.Structures)
        ' The base Structures layer is appended after all the layers that depend on it, and it
        ' gets no tree node.
        OnlyDataLayers.Add(Structures)
    End Sub

    '''<remarks>Infrastructure</remarks>
    Private Sub CompleteLoading_ReferenceGeometry()
        ''Reference Geometry------------------
        _ReferencePoints = New RASReferencePoints(Me)
        ' Reference points and lines are each added to both Layers and Nodes, so they take part in
        ' layer enumeration and also show in the tree.
        Layers.Add(ReferencePoints)
        Nodes.Add(ReferencePoints)
        _ReferenceLines = New RasReferenceLines(Me)
        Layers.Add(ReferenceLines)
        Nodes.Add(ReferenceLines)
        ''Reference Geometry------------------
    End Sub

    '''<remarks>Infrastructure</remarks>
    Private Sub CompleteLoading_PipeGeometry()
        ''Pipe Geometry------------------
        _PipeLinks = New RASPipeLinks(Me)
        ' Pipe links and pipe nodes follow the same Layers-plus-Nodes registration as the
        ' reference geometry.
        Layers.Add(PipeLinks)
        Nodes.Add(PipeLinks)
        _PipeNodes = New RASPipeNodes(Me)
        Layers.Add(PipeNodes)
        Nodes.Add(PipeNodes)
        ''Pipe Geometry------------------
    End Sub

    ''' <summary>
    ''' Checks that the file data we have matches the datestamp of what is currently on the file system, and reloads if out of data.
    ''' </summary>
    ''' 
    ''' <remarks>
    ''' * In general, we read the attribute values once per layer and cache the data in memory
    ''' * This provides a mechanism to sync up our layers if the underlying file has changed.
    ''' * Don't forget to set HDFFileDateLastRead to the right value when saving.
    ''' </remarks>
    Public Sub EnsureDataMatchesCurrentFileData()
        ' Any difference from the date recorded at the last successful open, newer or older,
        ' triggers a full Refresh. If the file was missing, that date was not updated.
        If _hdfFileDateLastRead <> SourceFileDate Then
            Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Reloads the parameters first, so the error message and file date are current. It then
    ''' discards the map-pixel cache, every FeatureLayer's table and the shared caches, so the data
    ''' is rebuilt lazily on next access. _extent, _nominalLength and _filterToleranceXY are not
    ''' reset here.
    ''' </summary>
    Public Sub Refresh()
        ErrorMessage = ""
        ReadParameters()

        _mapPixels = Nothing

        ' Only FeatureLayer instances hold cached tables; other entries in Layers are skipped.
        For Each l In (From lyr In Layers Where TypeOf lyr Is FeatureLayer)
            CType(l, FeatureLayer).ClearFeatureTable()
        Next

        SharedData.ClearAllCaches()

    End Sub

    ''' <remarks>
    ''' * This function should read all of the parameters in the file's geometry group.
    ''' * Each time data is needed, this function is called to read the most up to date information.
    ''' </remarks>
    Public Sub ReadParameters()
        ' Clearing the message first means a failure from an earlier read does not survive a
        ' successful one.
        ErrorMessage = ""

        Try
            ' The associations are recreated on every call, even if the file turns out to be
            ' missing, so the loads below always run against fresh objects.
            InitializeAssociations()
            If Not File.Exists(SourceFilename) Then
                ' Debug mode reports the full path and normal mode only the file name. The method
                ' returns without an exception, so callers must check ErrorMessage.
                If SharedData.DebugMode Then
                    ErrorMessage = "Geometry file '" & SourceFilename & "' not found."
                Else
                    ErrorMessage = "Geometry file '" & IO.Path.GetFileName(SourceFilename) & "' not found."
                End If
                Exit Sub
            End If

            Using hdfFile As New H5Reader(SourceFilename)
                ' The date is recorded as soon as the file opens and before any validation. A
                ' corrupt file is therefore not reread by EnsureDataMatchesCurrentFileData until
                ' its date changes.
                _hdfFileDateLastRead = Me.SourceFileDate

                ' A file that has a Results group is treated as a result file.
                _isResult = hdfFile.ExistsAsGroup("Results")

                '''Needed to make sure that .rasmap files can be loaded even if HDF file is missing right now.
                If hdfFile.ExistsAsGroup(sGeometry) = False Then
                    ' A missing geometry group is raised as BadFileException. The Catch below
                    ' turns it into ErrorMessage, so callers never see the exception itself.
                    Throw New BadFileException("Geometry/Result file is corrupted. Please recompute.")
                End If
                Dim hdfFileName As String = SourceFilename
                Dim geometryAttributeNames As List(Of String) = hdfFile.GetAttributeNames(sGeometry)
                ' A geometry group that exists but has no attributes is treated as corrupt in the
                ' same way.
                If geometryAttributeNames.Count = 0 Then
                    Throw New BadFileException("Geometry/Result file is corrupted. Please recompute.")
                End If
                ' Only three attribute names are handled and the rest are ignored. A missing
                ' attribute leaves the field from the previous read unchanged; for example, the
                ' old _terrainFilename survives if "Terrain Filename" is absent.
                For Each attributeName In geometryAttributeNames
                    Select Case attributeName
                        Case sSIUnits
                            Dim strSIUnits As String = ""
                            hdfFile.ReadAttributeScalar(sGeometry, sSIUnits, strSIUnits)
                            ' TryParse sets _SIUnits to False on text it cannot parse, so a
                            ' malformed flag falls back to non-SI units. WriteParameters writes
                            ' the value back as Boolean.ToString text.
                            Boolean.TryParse(strSIUnits, _SIUnits)
                        Case "Terrain Filename"
                            Dim _terrainFilenameRelative As String = ""
                            hdfFile.ReadAttributeScalar(sGeometry, "Terrain Filename", _terrainFilenameRelative)
                            ' The stored path is relative to the HDF file and is resolved against
                            ' SourceFilename here; WriteParameters does the reverse with
                            ' MakeRelative.
                            _terrainFilename = PathUtil.MakeAbsolute(_terrainFilenameRelative, hdfFileName)
                        Case "Terrain Layername"
                            hdfFile.ReadAttributeScalar(sGeometry, "Terrain Layername", _terrainLayername)
                        Case Else
                    End Select
                Next

                ' Each association reads its own attributes from the geometry group, using the
                ' objects InitializeAssociations has just created.
                _nValueAssociation.LoadAssociation(hdfFile, sGeometry, True)
                _infiltrationAssociation.LoadAssociation(hdfFile, sGeometry, True)
                _impervAssociation.LoadAssociation(hdfFile, sGeometry, True)
                _sedimentSoilsAssociation.LoadAssociation(hdfFile, sGeometry, True)
            End Using
        Catch ex As Exception
            ' Only the file name goes into the message, whatever the debug mode.
            ErrorMessage = "Error reading geometry parameters from file '" & IO.Path.GetFileName(SourceFilename) & "':  " & ex.Message
            ' For a result file with a Results object, the message is also copied there so the
            ' results layer reports the same failure.
            If IsResultFile AndAlso Results IsNot Nothing Then
                Results.ErrorMessage = ErrorMessage
                ErrorMessage = ErrorMessage
            End If
        End Try

    End Sub

    ''' <remarks>Infrastructure</remarks>
    Private Sub InitializeAssociations()
        ' One factory serves all four associations. It looks up or creates a LandCoverLayer for
        ' the association's absolute filename and passes Nothing as the group when
        ' SharedData.RasMapper is Nothing.
        Dim fc As Func(Of GeometryAssociation, Layer) =
            Function(ga)
                Return TryFindOrCreateLayer(Of LandCoverLayer)(
                    ga.AbsoluteFilename,
                    SharedData.RasMapper?.MapLayersGroup,
                    Function() New LandCoverLayer(ga.AbsoluteFilename))
            End Function
        _nValueAssociation = New GeometryAssociation("Land Cover", SourceFilename, fc)
        ' When the association moves to another layer, the DataChanged subscription moves from the
        ' old layer to the new one, so only the current land-cover layer raises NValueDataChanged.
        ' TryCast ignores layers that are not LandCoverLayer.
        AddHandler _nValueAssociation.AssociationChanged,
            Sub(prev As Layer, after As Layer)
                Dim prevLC = TryCast(prev, LandCoverLayer)
                Dim afterLC = TryCast(after, LandCoverLayer)
                If prevLC IsNot Nothing Then
                    RemoveHandler prevLC.DataChanged, AddressOf NValueDataChanged
                End If
                If afterLC IsNot Nothing Then
                    AddHandler afterLC.DataChanged, AddressOf NValueDataChanged
                End If
            End Sub

        ' Same hand-over of the DataChanged subscription as for Manning's n, routed to
        ' InfiltrationDataChanged.
        _infiltrationAssociation = New GeometryAssociation("Infiltration", SourceFilename, fc)
        AddHandler _infiltrationAssociation.AssociationChanged,
            Sub(prev As Layer, after As Layer)
                Dim prevLC = TryCast(prev, LandCoverLayer)
                Dim afterLC = TryCast(after, LandCoverLayer)
                If prevLC IsNot Nothing Then
                    RemoveHandler prevLC.DataChanged, AddressOf InfiltrationDataChanged
                End If
                If afterLC IsNot Nothing Then
                    AddHandler afterLC.DataChanged, AddressOf InfiltrationDataChanged
                End If
            End Sub

        ' Same hand-over, routed to PercentImperviousDataChanged.
        _impervAssociation = New GeometryAssociation("Percent Impervious", SourceFilename, fc)
        AddHandler _impervAssociation.AssociationChanged,
            Sub(prev As Layer, after As Layer)
                Dim prevLC = TryCast(prev, LandCoverLayer)
                Dim afterLC = TryCast(after, LandCoverLayer)
                If prevLC IsNot Nothing Then
                    RemoveHandler prevLC.DataChanged, AddressOf PercentImperviousDataChanged
                End If
                If afterLC IsNot Nothing Then
                    AddHandler afterLC.DataChanged, AddressOf PercentImperviousDataChanged
                End If
            End Sub

        ' The sediment association gets no AssociationChanged handler, so changes to its layer's
        ' data raise no callback from this class.
        _sedimentSoilsAssociation = New GeometryAssociation("Sediment Bed Material", SourceFilename, fc)
    End Sub

    ''' <summary>
    ''' Extent of RASGeometry
    ''' </summary>
    Public Overrides ReadOnly Property Extent As Extent
        Get
            ' The union of the five layer extents is computed once and then cached; nothing in
            ' this file resets _extent.
            If _extent Is Nothing Then
                Dim riverExtent = River.Extent
                Dim xsExtent = XS.Extent
                Dim xsiSurfaceExtent = XSInterpolationSurface.Extent
                Dim storageAreaExtent = StorageArea.Extent
                Dim D2FlowAreaExtent = D2FlowArea.Extent
                _extent = New Extent(New IExtent() {riverExtent, xsExtent, xsiSurfaceExtent, storageAreaExtent, D2FlowAreaExtent})
            End If
            Return _extent
        End Get
    End Property

    ''' <summary>
    ''' Does nothing while IsEditingData is set. It writes the same attributes that ReadParameters
    ''' reads, plus the terrain file date.
    ''' </summary>
    Public Sub WriteParameters()

        If IsEditingData Then Exit Sub

        ' The writer is opened outside the Try, so a failure to open reaches the caller. Failures
        ' while writing are reported as a status message when RasMapper exists, and then rethrown.
        Using hdfFile As New H5Writer(SourceFilename)
            Try
                Dim geometryGroupName As String = sGeometry
                ' Creates the geometry group if needed, so the attribute writes that follow have a
                ' target.
                If hdfFile.ExistsAsGroup(geometryGroupName) = False Then
                    hdfFile.CreateGroup(geometryGroupName)
                End If

                hdfFile.WriteAttribute(geometryGroupName, sSIUnits, _SIUnits.ToString)

                ' The terrain path is stored relative to the HDF file, the inverse of the
                ' MakeAbsolute call in ReadParameters.
                Dim _terrainFilenameRelative As String = PathUtil.MakeRelative(_terrainFilename, SourceFilename)
                hdfFile.WriteAttribute(geometryGroupName, "Terrain Filename", _terrainFilenameRelative)
                ' When the terrain file does not exist, TerrainFileDate supplies an empty string.
                hdfFile.WriteAttribute(geometryGroupName, "Terrain File Date", TerrainFileDate)
                hdfFile.WriteAttribute(geometryGroupName, "Terrain Layername", _terrainLayername)

                ' All four associations are written, so a later ReadParameters can load each of
                ' them.
                NValueAssociation.SaveAssociation(hdfFile, geometryGroupName)
                InfiltrationAssociation.SaveAssociation(hdfFile, geometryGroupName)
                SedimentSoilsAssociation.SaveAssociation(hdfFile, geometryGroupName)
                PercentImperviousAssociation.SaveAssociation(hdfFile, geometryGroupName)

            Catch ex As Exception
                If SharedData.RasMapper IsNot Nothing Then
                    ' The status message is shown only when a RasMapper instance exists; the Throw
                    ' that follows rethrows in either case.
                    SharedData.RasMapper.StatusMessageAdd("Error writing geometry parameters to file: " & SourceFilename)
                End If
                Throw
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Reads the root "Units System" attribute instead of the geometry group's SI flag. Only a
    ''' string equal to sSIUnits, after trimming and ignoring case under the current culture,
    ''' returns SIUnits. A missing file, a missing attribute, a non-string or empty value, or any
    ''' other text returns USCustomary; for example " us customary " gives USCustomary.
    ''' </summary>
    Public Function ReadUnitSystem() As SharedData.EnumUnits

        If Not SourceFileExists Then Return SharedData.EnumUnits.USCustomary

        Using hdfFile As New H5Reader(SourceFilename)
            Dim rootAttributes = hdfFile.ReadAllAttributes("/")
            Dim unitsObj As Object = Nothing
            If rootAttributes.TryGetValue("Units System", unitsObj) Then
                Dim units = TryCast(unitsObj, String)
                If String.IsNullOrEmpty(units) Then Return SharedData.EnumUnits.USCustomary
                units = units.Trim
                If String.Equals(units, "US Customary", StringComparison.CurrentCultureIgnoreCase) Then
                    Return SharedData.EnumUnits.USCustomary
                ElseIf String.Equals(units, sSIUnits, StringComparison.CurrentCultureIgnoreCase) Then
                    Return SharedData.EnumUnits.SIUnits
                Else
                    Return SharedData.EnumUnits.USCustomary
                End If
            Else
                Return SharedData.EnumUnits.USCustomary
            End If
        End Using

    End Function

    Private Sub PropagateFileNotFoundErr()
        Me.ErrorMessage = "File '" & IO.Path.GetFileName(SourceFilename) & "' not found."
        ' The wording depends on whether a Results object exists. In the results case the message
        ' is also pushed to Results so both layers show it.
        If Results Is Nothing = True Then
            ErrorMessage = "Geometry file '" & IO.Path.GetFileName(SourceFilename) & "' not found. Please recompute your geometry."
        Else
            ErrorMessage = "Results file '" & IO.Path.GetFileName(SourceFilename) & "' not found. Please recompute your results."
            Results.ErrorMessage = ErrorMessage
        End If
    End Sub


    Public Function Overlaps(raster As RasterM) As Boolean
        ' OrElse stops at the first area that overlaps. Each extent is cast with DirectCast, so it
        ' must be a Feature at run time or an InvalidCastException is thrown.
        If raster.Overlaps(DirectCast(_StorageArea.Extent, Feature)) OrElse raster.Overlaps(DirectCast(_D2FlowArea.Extent, Feature)) OrElse raster.Overlaps(DirectCast(_XSInterpolationSurface.Extent, Feature)) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Clears any cached RASGeometryMapPoints
    ''' </summary>
    ''' 
    ''' <remarks>
    ''' Thread safe clears cache of RASGeometryMapPoints
    ''' </remarks>
    Public Sub ClearMapPixels()
        ' The next MapPixels(raster) call then builds a new RASGeometryMapPoints from scratch.
        _mapPixels = Nothing
    End Sub

    ''' <summary>
    ''' Keeps a single cached instance and recomputes it only when the raster differs by
    ''' EqualRasterM. Every caller gets the same object back, so a call with a different raster
    ''' overwrites the data that earlier callers are still holding.
    ''' </summary>
    Public Function MapPixels(raster As RasterM) As RASGeometryMapPoints
        If _mapPixels Is Nothing Then
            _mapPixels = New RASGeometryMapPoints(Me)
        End If
        If _mapPixels.Raster Is Nothing OrElse Not _mapPixels.Raster.EqualRasterM(raster) Then
            _mapPixels.ComputeForRaster(raster)
        End If
        Return _mapPixels
    End Function

    ''' <summary>
    ''' Unlike the raster overload, the point, line and terrain overloads build a new instance on
    ''' each call and never touch _mapPixels.
    ''' </summary>
    Public Function MapPixels(pms As IPoints) As RASGeometryMapPoints
        Dim mapPts = New RASGeometryMapPoints(Me)
        mapPts.ComputeForPoints(pms, True)
        Return mapPts
    End Function

    ''' <summary>
    ''' Intersections come back through the ByRef list. A NaN maxSegmentLen is passed to
    ''' ComputeForLine unchanged.
    ''' </summary>
    Public Function MapPixels(cutline As Polyline, ByRef intersections As List(Of PointOnPolyline), Optional maxSegmentLen As Double = Double.NaN) As RASGeometryMapPoints
        Dim mapPts = New RASGeometryMapPoints(Me)
        mapPts.ComputeForLine(cutline, intersections, maxSegmentLen)
        Return mapPts
    End Function
    ''' <summary>
    ''' Same as the plain line overload, but the terrain layer is passed to the line computation.
    ''' </summary>
    Public Function MapPixels(cutline As Polyline, cutTerrain As TerrainLayer, ByRef intersections As List(Of PointOnPolyline), Optional maxSegmentLen As Double = Double.NaN) As RASGeometryMapPoints
        Dim mapPts = New RASGeometryMapPoints(Me)
        mapPts.ComputeForLine(cutline, cutTerrain, intersections, maxSegmentLen)
        Return mapPts
    End Function
    ''' <summary>
    ''' The extraPoints list is passed to ComputeForLine together with the cutline.
    ''' </summary>
    Public Function MapPixels(cutline As Polyline, extraPoints As List(Of PointOnPolyline), ByRef intersections As List(Of PointOnPolyline), Optional maxSegmentLen As Double = Double.NaN) As RASGeometryMapPoints
        Dim mapPts = New RASGeometryMapPoints(Me)
        mapPts.ComputeForLine(cutline, extraPoints, intersections, maxSegmentLen)
        Return mapPts
    End Function

    Public ReadOnly Property HDFFileIsFree As Boolean
        Get
            ' Tests for write access by opening a writer and disposing it at once. Any exception
            ' while opening, whatever its cause, is reported as False.
            Try
                Using hdfFile As New H5Writer(SourceFilename)
                    Return True
                End Using
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property


    Public ReadOnly Property SIUnits As Boolean
        Get
            Return _SIUnits
        End Get
    End Property

    Private Function NominalLength() As Double
        ' These calls make the four layers load their feature tables before their extents are
        ' read. MeshPerimeters and MeshPoints, which NominalExtent also uses, are not loaded here.
        XS.FeatureTable()
        River.FeatureTable()
        StorageArea.FeatureTable()
        D2FlowArea.FeatureTable()

        ' The diagonal of the combined extent is cached once it has been computed; nothing in this
        ' file resets it.
        If Double.IsNaN(_nominalLength) Then
            Dim l = NominalExtent()
            If l IsNot Nothing Then
                _nominalLength = CType(l, Extent).DeltaXY
            End If
        End If
        Return _nominalLength
    End Function

    ''' <returns>The extent of all of the visible layers of interest in feet or meters</returns>
    Public Function NominalExtent() As Extent
        Return New Extent(New IExtent() {XS.Extent, River.Extent, StorageArea.Extent, D2FlowArea.Extent, MeshPerimeters.Extent, MeshPoints.Extent})
    End Function

    ''' <summary>
    ''' Gets FilterToleranceXY as in units
    ''' </summary>
    Public ReadOnly Property FilterToleranceXY As Double
        Get
            ' The base tolerance is 0.03 m or 0.1 ft, capped at one ten-thousandth of the nominal
            ' diagonal. With SI units and a 100 m diagonal the cap is 0.01, so 0.01 is used; with
            ' a 5000 m diagonal the cap is 0.5, so 0.03 is kept. A zero or NaN length keeps the
            ' base value. The result is cached, so a later change of units does not alter it.
            If Double.IsNaN(_filterToleranceXY) = True Then
                Dim filterTol As Double
                If _SIUnits Then
                    filterTol = 0.03   ' meters
                Else
                    filterTol = 0.1    ' feet
                End If

                Dim nomLength = NominalLength()
                If nomLength <> 0.0 AndAlso Double.IsNaN(nomLength) = False Then
                    _filterToleranceXY = Math.Min(filterTol, nomLength * 0.0001)
                Else
                    _filterToleranceXY = filterTol
                End If
            End If
            Return _filterToleranceXY
        End Get
    End Property

    ''' <summary>
    ''' Gets FilterToleranceZ as in units
    ''' </summary>
    Public ReadOnly Property FilterToleranceZ As Double
        Get
            ' The Z tolerance is a fixed value per unit system, not scaled by extent and not
            ' cached.
            If SIUnits Then
                Return 0.003  ' meters
            Else
                Return 0.01    ' feet
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gets FilterToleranceTIN or FilterToleranceXY as in units
    ''' </summary>
    Public ReadOnly Property FilterToleranceTIN As Double
        Get
            ' Uses the XY tolerance including its extent-based cap, whereas
            ' DefaultFilterToleranceTIN returns only the unscaled base values.
            Return FilterToleranceXY
        End Get
    End Property


    Public Overrides ReadOnly Property BaseGroupType As Type
        Get
            Return GetType(GeometriesGroup)
        End Get
    End Property

    Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean
        Get
            Return _CanMoveToAnotherLevel
        End Get
    End Property

    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            Return _CanRename
        End Get
    End Property

    Public Overrides ReadOnly Property CanRemove As Boolean
        Get
            ' Result files cannot be removed from the map; plain geometry files can.
            Return Not IsResultFile
        End Get
    End Property

    Public Overrides ReadOnly Property LayerPropertiesText As String
        Get
            Return _LayerPropertiesText
        End Get
    End Property

    ''' <summary>
    ''' Shared helper that needs no instance and applies no scaling by nominal length.
    ''' </summary>
    Public Shared Function DefaultFilterToleranceTIN(SIUnits As Boolean) As Double
        If SIUnits Then Return 0.03
        Return 0.1
    End Function

    ''' <summary>
    ''' Searches only the child Nodes, so Me is not in the list unless it also appears among its own
    ''' descendants.
    ''' </summary>
    Public Function FindAllGeometries() As List(Of RASGeometry)
        Dim geoms As New List(Of RASGeometry)
        FindGeometries(Nodes, geoms)
        Return geoms
    End Function

    Private Sub FindGeometries(treeNodes As TreeNodeCollection, geometries As List(Of RASGeometry))
        ' Depth-first walk that also descends into RASGeometry nodes it has already collected, so
        ' nested geometries are found too.
        For Each node As TreeNode In treeNodes
            Dim geo = TryCast(node, RASGeometry)
            If geo IsNot Nothing Then
                geometries.Add(geo)
            End If
            If node.Nodes.Count > 0 Then
                FindGeometries(node.Nodes, geometries)
            End If
        Next
    End Sub

    Protected Overrides Function GetEditContextMenuTitle() As String
        Return "Edit Geometry"
    End Function

    Public Sub Save()
        ' A single writer is shared, and each IGeometryLayer writes its feature table into the
        ' file in turn, in Layers order.
        Using hdfFile As New H5Writer(SourceFilename)
            For Each l In Layers.Where(Function(lyr) TypeOf lyr Is IGeometryLayer)
                Dim geoLayer = CType(l, IGeometryLayer)
                If geoLayer IsNot Nothing Then
                    geoLayer.HDFSaveFeatureTable(hdfFile)
                End If
            Next
        End Using
    End Sub
    Public Sub LoadSaveAllLayers()
        Dim featureLayers = (
            From lyr In Me.Layers
            Where TypeOf lyr Is FeatureLayer
            Select DirectCast(lyr, FeatureLayer)
            ).ToList

        ' Loads every table into memory before any layer saves, so no layer reads the file after
        ' another has begun writing it.
        For Each lyr In featureLayers
            lyr.FeatureTable()
        Next

        ' The suppressor covers the whole save loop and is disposed when the loop ends or throws.
        Using New MultiLayerReloadSuppressor(featureLayers)
            For Each lyr In featureLayers
                lyr.Save()
            Next
        End Using

    End Sub

    ''' <summary>
    ''' The filename of the terrain that the geometry was computed with.
    ''' </summary>
    Public ReadOnly Property TerrainFilename As String
        Get
            ' Holds the absolute path resolved by ReadParameters, or the last value read if a
            ' later file lacked the attribute.
            Return _terrainFilename
        End Get
    End Property

    ''' <summary>
    ''' The layer name of the terrain that the geometry was computed with.
    ''' </summary>
    Public ReadOnly Property TerrainLayername As String
        Get
            Return _terrainLayername
        End Get
    End Property

    ''' <summary>
    ''' Get the DSS Datetime of when terrain file was last changed.
    ''' </summary>
    Public ReadOnly Property TerrainFileDate As String
        Get
            ' Returns an empty string when the terrain file does not exist; otherwise its
            ' modification time as DSS date text, as stored in "Terrain File Date".
            Return If(File.Exists(_terrainFilename),
                DSS.ConvertToDSSDateTime(FileDateTime(_terrainFilename)),
                "")
        End Get
    End Property


End Class
