' Holds the hydraulic structures of a RAS geometry (inline, lateral, bridge, culvert, multiple
' opening and SA/2D connection features) as a polyline feature layer. Each DataTable row carries
' scalar attributes, station/elevation profiles and bridge collections. HDFLoadFeatureTable and
' HDFSaveFeatureTable move the table to and from the Geometry/Structures group, packing each
' profile column into shared point arrays addressed by per-feature index/count pairs. The two
' Stream members make a smaller binary round trip that must read fields in the order they were
' written. Result readers build HDF dataset paths from the structure type, connection name and
' SA/2D names, swapping the "Base Output" segment for DSS output blocks. Geometry helpers derive
' river stations from the cross-section interpolation surface and assign 2D mesh cells under the
' headwater and tailwater segments of another structure layer.
Imports H5Assist.VB
Imports RasMapperLib.Names
Imports RasMapperLib.Mapping
Imports System.Collections.Concurrent
Imports Utility.Extensions
Imports Utility.Systems.Pipe

''' <summary>
''' A feature id (fid) is a row position in FeatureTable. The getters and setters below index
''' FeatureRow(fid) by column name, so the names they use must stay identical to the first name
''' given to each column in LoadDefaultAttributeColumns.
''' </summary>
Public Class StructureLayer
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer, IProvideWidth, IEnforceBreaklineLayer, IFlowHydrograph, IHasRRRSLayer, IHasProfileProperties, IStructureLayer
    ''' <summary>
    ''' Exposes the shared HDFGroupName constant through IGeometryLayer under a private member, so
    ''' the public constant keeps its plain name on the class.
    ''' </summary>
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String = HDFGroupName Implements IGeometryLayer.HDFGroupName

    ' Geometry/Structure Attributes
    Public Const sPlotWidth As String = "Plot Width"
    Public Const sPlotBreach As String = "Plot Breach"
    Public Const sInlineStructure As String = "Inline Structure"
    Public Const sLateralStructure As String = "Lateral Structure"
    Public Const sSA2DConnection As String = "SA/2D Connection"
    Public Const sStructures As String = "Structures"
    ''' <summary>
    ''' Column read by GetWidth and written by SetWeirWidth; Cols.Weir.Width holds the same string,
    ''' and both must change together.
    ''' </summary>
    Public Const sWeirWidthColumn As String = "Weir Width"
    ''' <summary>
    ''' Counter behind IsEditingData: any value above zero reports that data is being edited.
    ''' Nothing in this class changes it, so code that raises it must lower it again or the layer
    ''' keeps reporting an edit in progress.
    ''' </summary>
    Friend IsEditingDataSemaphore As Integer = 0
    ''' <summary>
    ''' Every dataset path below is built inside this group. HDFSaveFeatureTable creates the group
    ''' before writing them and deletes the whole group when the layer has no features.
    ''' </summary>
    Public Const HDFGroupName = "Geometry/Structures"
    ''' <summary>
    ''' Managed attribute columns, read by ReadManagedColumns and written by WriteManagedColumns.
    ''' </summary>
    Const AttributesDset = HDFGroupName & "/" & "Attributes"
    ''' <summary>
    ''' Compound dataset with one row per feature, in fid order, holding an index and a count for
    ''' each profile column. The loader finds each field by name, so the field order only has to
    ''' agree with the values written row by row.
    ''' </summary>
    Const TablesDset = HDFGroupName & "/" & "Table Info"
    ''' <summary>
    ''' Points of nine profile columns (centerline, bridge upstream/downstream, bridge weir, bridge
    ''' lid and cross-section profiles) share this one array, and the Table Info pairs say which
    ''' rows belong to which feature and column.
    ''' </summary>
    Const ProfilesDset = HDFGroupName & "/" & "Profile Data"
    ''' <summary>
    ''' The four Mannings columns (bridge and cross-section, upstream and downstream) share this
    ''' array, with index/count pairs kept separately from the profile array.
    ''' </summary>
    Const MannDset = HDFGroupName & "/" & "Mannings Data"
    ''' <summary>
    ''' Rating curve points alone, addressed by the "RC (Index)" and "RC (Count)" fields.
    ''' </summary>
    Const RatingCurveDset = HDFGroupName & "/" & "Rating Curve Data"

    ''' <summary>
    ''' Interface members for river-station handling, kept private so they are reached only through
    ''' IHasRRRSLayer.
    ''' </summary>
    Private Property _unitsRiverStation As SharedData.EnumRSUnits Implements IHasRRRSLayer.UnitsRiverStation
    Private Property _riverStationDecimalPlaces As Integer Implements IHasRRRSLayer.RiverStationDecimalPlaces

    Public Overrides Property SimpleFeatureTypeName As String = "Structure"

    ''' <summary>
    ''' Set only by the geometry constructor; a layer built from a DataTable leaves it Nothing, and
    ''' members that read Geometry or Geometry.Results depend on it.
    ''' </summary>
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry

    ''' <summary>
    ''' With CanEdit False, edit requests on this layer are routed to the parent rather than handled
    ''' here.
    ''' </summary>
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return sStructures
        End Get
    End Property

    Public Overrides ReadOnly Property CanEdit As Boolean = False

    ''' <summary>
    ''' Breakline column pairs for IEnforceBreaklineLayer: the column name and the disk name differ
    ''' for near and far spacing, while near repeats uses the same string for both.
    ''' </summary>
    Public ReadOnly Property NearSpacingColumnName As String = "Near Spacing" Implements IEnforceBreaklineLayer.NearSpacingColumnName
    Public ReadOnly Property NearSpacingDiskName As String = "Cell Spacing Near" Implements IEnforceBreaklineLayer.NearSpacingDiskName
    Public ReadOnly Property FarSpacingColumnName As String = "Far Spacing" Implements IEnforceBreaklineLayer.FarSpacingColumnName
    Public ReadOnly Property FarSpacingDiskName As String = "Cell Spacing Far" Implements IEnforceBreaklineLayer.FarSpacingDiskName
    Public ReadOnly Property NearRepeatsColumnName As String = "Near Repeats" Implements IEnforceBreaklineLayer.NearRepeatsColumnName
    Public ReadOnly Property NearRepeatsDiskName As String = "Near Repeats" Implements IEnforceBreaklineLayer.NearRepeatsDiskName

    ''' <summary>
    ''' Reports editing from the counter field, so nested raises and lowers stay balanced as long as
    ''' each raise has a matching lower.
    ''' </summary>
    Public Overrides ReadOnly Property IsEditingData As Boolean
        Get
            Return IsEditingDataSemaphore > 0
        End Get
    End Property

    ''' <summary>
    ''' Binds the layer to a geometry and its source file; the HDF, result, mesh and river-station
    ''' members all reach through Geometry.
    ''' </summary>
    Public Sub New(geometry As RASGeometry)
        ' The layer name is the sStructures constant, which DefaultLayerName also returns.
        MyBase.New(sStructures, geometry.SourceFilename, True, True)
        _Geometry = geometry
    End Sub

    ''' <summary>
    ''' Builds a detached layer from an existing table. DataTable.Copy duplicates schema and rows,
    ''' so later edits on either table do not reach the other; Geometry stays Nothing here.
    ''' </summary>
    Public Sub New(overrideDT As DataTable)
        MyBase.New(sStructures)
        OverrideFeatureTable(overrideDT.Copy())
    End Sub

    ''' <summary>
    ''' Declares the feature table schema. AddManagedAttributeColumn takes a second name that
    ''' differs from the first for several columns, for example "Structure Type" with "Mode" and
    ''' "Use WS Critia" with "Use WS for Weir Reference"; the accessors in this class index rows by
    ''' the first name.
    ''' </summary>
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()

        ' Debug-only columns are hidden normally and shown grayed out when SharedData.DebugMode is
        ' on.
        Dim stateDebugMode As DataColumnViewState = DataColumnViewState.Invisible
        If SharedData.DebugMode Then
            stateDebugMode = DataColumnViewState.GrayedOut
        End If

        ' This group is reused at the end of the method for ComputedUnroundedRS, so that column
        ' joins the river, reach and station columns.
        Dim llGroup As New DataColumnGroup("River, Reach, River Station", True)
        ' XMLTypeAttr is the column GetStructureType reads; code in this class compares it with
        ' "Bridge", "Culvert", "Multiple Opening", "Inline", "Lateral" and "Connection".
        AddManagedAttributeColumn(XMLTypeAttr, XMLTypeAttr, GetType(String), Nothing, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("River", "River", GetType(String), llGroup, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("Reach", "Reach", GetType(String), llGroup, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("River Station", "RS", GetType(String), llGroup, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("Node Name", "Node Name", GetType(String), llGroup, DataColumnViewState.FreeRange, False)


        Dim gConnectionInfo As New DataColumnGroup("Connection Information", True)
        AddManagedAttributeColumn("Connection Name", "Connection", GetType(String), gConnectionInfo, DataColumnViewState.GrayedOut, False)
        ' This "Structure Type" column holds the mode read by GetMode and SetMode, not the
        ' structure type, which lives in the XMLTypeAttr column.
        AddManagedAttributeColumn("Structure Type", sModeGroup, GetType(String), gConnectionInfo, DataColumnViewState.GrayedOut, False)


        AddManagedAttributeColumn("Last Edited", "Last Edited", GetType(String), Nothing, stateDebugMode, False)
        AddManagedAttributeColumn("Node Descriptions", "Description", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Group Name", "Groupname", GetType(String), Nothing, DataColumnViewState.Invisible, False)

        ' Single column; GetWidth returns NaN for an empty cell, and Stream writes that NaN as it
        ' is.
        AddManagedAttributeColumn(sWeirWidthColumn, sWeirWidthColumn, GetType(Single), Nothing, DataColumnViewState.FreeRange, False)


        AddManagedAttributeColumn("Upstream Distance", "Upstream Distance", GetType(Single), Nothing, DataColumnViewState.FreeRange, False)

        ' Upstream side: a "US Type" of "2D" makes GetStructureUSMesh look up the mesh named in
        ' "US SA/2D", and IsConnectionInternal compares that name with "DS SA/2D".
        Dim gUS As New DataColumnGroup(sUpstreamInfoGroup, True)
        AddManagedAttributeColumn("US Type", "US Type", GetType(String), gUS, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("US River", "US River", GetType(String), gUS, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("US Reach", "US Reach", GetType(String), gUS, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("US River Station", "US RS", GetType(String), gUS, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("US SA/2D", "US SA/2D", GetType(String), gUS, DataColumnViewState.GrayedOut, False)

        ' Downstream counterpart of the upstream group, read the same way by GetStructureDSMesh.
        Dim gDS As New DataColumnGroup(sDownstreamInfoGroup, True)
        AddManagedAttributeColumn("DS Type", "DS Type", GetType(String), gDS, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("DS River", "DS River", GetType(String), gDS, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("DS Reach", "DS Reach", GetType(String), gDS, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("DS River Station", "DS RS", GetType(String), gDS, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("DS SA/2D", "DS SA/2D", GetType(String), gDS, DataColumnViewState.GrayedOut, False)


        Dim groupWeirInfo As New DataColumnGroup(sWeirInfoGroup, True)
        AddManagedAttributeColumn("Weir Max Submergence", "Weir Max Submergence", GetType(Single), groupWeirInfo, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Weir Min Elevation", "Weir Min Elevation", GetType(Single), groupWeirInfo, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Weir Coef", "Weir Coef", GetType(Single), groupWeirInfo, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Weir Shape", "Weir Shape", GetType(String), groupWeirInfo, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Weir Design EG Head", "Weir Design EG Head", GetType(Single), groupWeirInfo, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Weir Design Spillway HT", "Weir Design Spillway HT", GetType(Single), groupWeirInfo, DataColumnViewState.FreeRange, False)
        ' The two slopes are grayed out but are carried through the binary Stream round trip.
        AddManagedAttributeColumn("Weir US Slope", "Weir US Slope", GetType(Single), groupWeirInfo, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("Weir DS Slope", "Weir DS Slope", GetType(Single), groupWeirInfo, DataColumnViewState.GrayedOut, False)

        Dim grpLSWeirInfo As New DataColumnGroup(sLSWeirInfoGroup, True)
        ' Headwater and tailwater positions are stored as integers while the distances are Single.
        AddManagedAttributeColumn("LW HW Position", "LW HW Position", GetType(Integer), grpLSWeirInfo, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("LW TW Position", "LW TW Position", GetType(Integer), grpLSWeirInfo, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("LW HW Distance", "LW HW Distance", GetType(Single), grpLSWeirInfo, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("LW TW Distance", "LW TW Distance", GetType(Single), grpLSWeirInfo, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("Span Multiple", "LW Span Multiple", GetType(Boolean), grpLSWeirInfo, DataColumnViewState.GrayedOut, False)

        Dim groupComputeOptions As New DataColumnGroup("Compute Options", True)
        AddManagedAttributeColumn("Use 2D for Overflow", "Use 2D for Overflow", GetType(Boolean), groupComputeOptions, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("Use Velocity into 2D", "Use Velocity into 2D", GetType(Boolean), groupComputeOptions, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("Use Override HW Connectivity", "Use Override HW Connectivity", GetType(Boolean), groupComputeOptions, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("Use Override TW Connectivity", "Use Override TW Connectivity", GetType(Boolean), groupComputeOptions, DataColumnViewState.GrayedOut, False)


        Dim grpPilotFlow As New DataColumnGroup("Pilot Flow", True)
        AddManagedAttributeColumn("Pilot Flow", "Pilot Flow", GetType(Single), grpPilotFlow, DataColumnViewState.GrayedOut, False)

        Dim grpHTAB As New DataColumnGroup("HTAB Options", True)
        ' HTAB values are integers for counts and points and Single for the maxima; this group
        ' object is reused later for UseOverrideHTabIBCurves.
        AddManagedAttributeColumn("HTAB FF Points", "HTAB FF Points", GetType(Integer), grpHTAB, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("HTAB RC Count", "HTAB RC Count", GetType(Integer), grpHTAB, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("HTAB RC Points", "HTAB RC Points", GetType(Integer), grpHTAB, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("HTAB HW Max", "HTAB HW Max", GetType(Single), grpHTAB, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("HTAB TW Max", "HTAB TW Max", GetType(Single), grpHTAB, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("HTAB Max Flow", "HTAB Max Flow", GetType(Single), grpHTAB, DataColumnViewState.FreeRange, False)

        Me.InitializeBreaklineColumns()

        Dim grpLineRouting As New DataColumnGroup(sLinearRouting, True)
        AddManagedAttributeColumn("Linear Routing Positive Coef.", "Linear Routing Positive Coef", GetType(Single), grpLineRouting, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Linear Routing Negative Coef.", "Linear Routing Negative Coef", GetType(Single), grpLineRouting, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Linear Routing Elev.", "Linear Routing Elevation", GetType(Single), grpLineRouting, DataColumnViewState.FreeRange, False)


        ' A separate group object from grpLSWeirInfo, with the shorter caption "LS Weir Info".
        Dim gHagers As New DataColumnGroup("LS Weir Info", True)
        AddManagedAttributeColumn("Hagers Weir Coef", "Hagers Weir Coef", GetType(Single), gHagers, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Hagers Height", "Hagers Height", GetType(Single), gHagers, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Hagers Slope", "Hagers Slope", GetType(Single), gHagers, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Hagers Angle", "Hagers Angle", GetType(Single), gHagers, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Hagers Radius", "Hagers Radius", GetType(Single), gHagers, DataColumnViewState.FreeRange, False)
        ' Column name "Use WS Critia" is spelled this way and Cols.UseWSCritia matches it, so both
        ' must stay identical.
        AddManagedAttributeColumn("Use WS Critia", "Use WS for Weir Reference", GetType(Boolean), gHagers, DataColumnViewState.FreeRange, False)


        Dim grpBridgeOptions As New DataColumnGroup("Bridge Options", True)
        AddManagedAttributeColumn("Friction in Momentum", "Use Friction in Momentum", GetType(Boolean), grpBridgeOptions, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Weight in Momentum", "Use Weight in Momentum", GetType(Boolean), grpBridgeOptions, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Use Critical WS", "Use Critical US", GetType(Boolean), grpBridgeOptions, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Press Criteria EG", "Use EG for Pressure Criteria", GetType(Boolean), grpBridgeOptions, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Ice Option", "Ice Option", GetType(Integer), grpBridgeOptions, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Weir Skew", "Weir Skew", GetType(Single), grpBridgeOptions, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Pier Skew", "Pier Skew", GetType(Single), grpBridgeOptions, DataColumnViewState.FreeRange, False)

        Dim grpBridge2DBanks As New DataColumnGroup("Bridge (2D) Bank Stations", True)
        AddManagedAttributeColumn("BR US Left Bank", "BR US Left Bank", GetType(Single), grpBridge2DBanks, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("BR US Right Bank", "BR US Right Bank", GetType(Single), grpBridge2DBanks, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("BR DS Left Bank", "BR DS Left Bank", GetType(Single), grpBridge2DBanks, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("BR DS Right Bank", "BR DS Right Bank", GetType(Single), grpBridge2DBanks, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("XS US Left Bank", "XS US Left Bank", GetType(Single), grpBridge2DBanks, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("XS US Right Bank", "XS US Right Bank", GetType(Single), grpBridge2DBanks, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("XS DS Left Bank", "XS DS Left Bank", GetType(Single), grpBridge2DBanks, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("XS DS Right Bank", "XS DS Right Bank", GetType(Single), grpBridge2DBanks, DataColumnViewState.FreeRange, False)

        Dim grpBridge2DIneffAreas As New DataColumnGroup("Bridge (2D) Ineffective Areas", True)
        AddManagedAttributeColumn("US Left Ineff Sta", "US Ineff Left Sta", GetType(Single), grpBridge2DIneffAreas, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("US Left Ineff Elev", "US Ineff Left Elev", GetType(Single), grpBridge2DIneffAreas, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("US Right Ineff Sta", "US Ineff Right Sta", GetType(Single), grpBridge2DIneffAreas, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("US Right Ineff Elev", "US Ineff Right Elev", GetType(Single), grpBridge2DIneffAreas, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("DS Left Ineff Sta", "DS Ineff Left Sta", GetType(Single), grpBridge2DIneffAreas, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("DS Left Ineff Elev", "DS Ineff Left Elev", GetType(Single), grpBridge2DIneffAreas, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("DS Right Ineff Sta", "DS Ineff Right Sta", GetType(Single), grpBridge2DIneffAreas, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("DS Right Ineff Elev", "DS Ineff Right Elev", GetType(Single), grpBridge2DIneffAreas, DataColumnViewState.FreeRange, False)

        ' Added to the HTAB group declared earlier, so it appears with the other HTAB options
        ' despite its later position.
        AddManagedAttributeColumn("UseOverrideHTabIBCurves", "Use Override HTabIBCurves", GetType(Boolean), grpHTAB, DataColumnViewState.FreeRange, False)
        ' Shown only in debug mode, through stateDebugMode.
        AddManagedAttributeColumn("SNET Node Index", "SNN ID", GetType(Integer), Nothing, stateDebugMode, False)
        AddManagedAttributeColumn("Default Centerline", "Default Centerline", GetType(Boolean), Nothing, DataColumnViewState.Invisible, False)
        ' Terrain/profile group for the centerline profile and its two flags.
        Dim grpTerrain As New DataColumnGroup("Terrain/Profile", False)
        ' Holds an IProfileInfo: an InMemoryProfileInfo after loading or SetProfile, or a
        ' TerrainQueryProfileInfo after SetProfileTrackTerrain.
        AddAttributeColumn("Centerline Profile", GetType(IProfileInfo), grpTerrain, DataColumnViewState.GrayedOut)
        ' Hidden flags; the HDF loader sets both to False for every feature, and
        ' SetProfileTrackTerrain sets Track Terrain to True.
        AddAttributeColumn("Track Terrain", GetType(Boolean), grpTerrain, DataColumnViewState.Invisible)
        AddAttributeColumn("Auto Update", GetType(Boolean), grpTerrain, DataColumnViewState.Invisible)

        ' Object-valued profile columns; their contents are saved by the index/count tables and
        ' point arrays in HDFSaveFeatureTable.
        AddAttributeColumn("Upstream BR Profile", GetType(IProfileInfo), Nothing, DataColumnViewState.Invisible)
        AddAttributeColumn("Downstream BR Profile", GetType(IProfileInfo), Nothing, DataColumnViewState.Invisible)
        AddAttributeColumn("Upstream BR Mannings", GetType(IProfileInfo), Nothing, DataColumnViewState.Invisible)
        AddAttributeColumn("Downstream BR Mannings", GetType(IProfileInfo), Nothing, DataColumnViewState.Invisible)
        AddAttributeColumn("Upstream BR Weir Profile", GetType(IProfileInfo), Nothing, DataColumnViewState.Invisible)
        AddAttributeColumn("Downstream BR Weir Profile", GetType(IProfileInfo), Nothing, DataColumnViewState.Invisible)
        AddAttributeColumn("Upstream BR Lid Profile", GetType(IProfileInfo), Nothing, DataColumnViewState.Invisible)
        AddAttributeColumn("Downstream BR Lid Profile", GetType(IProfileInfo), Nothing, DataColumnViewState.Invisible)
        AddAttributeColumn("Upstream XS Profile", GetType(IProfileInfo), Nothing, DataColumnViewState.Invisible)
        AddAttributeColumn("Downstream XS Profile", GetType(IProfileInfo), Nothing, DataColumnViewState.Invisible)
        AddAttributeColumn("Upstream XS Mannings", GetType(IProfileInfo), Nothing, DataColumnViewState.Invisible)
        AddAttributeColumn("Downstream XS Mannings", GetType(IProfileInfo), Nothing, DataColumnViewState.Invisible)
        AddAttributeColumn("Rating Curve", GetType(IProfileInfo), Nothing, DataColumnViewState.Invisible)

        ' Per-feature bridge lists, read and written by the AbutmentData, PierData and
        ' BridgeCoefficientData collection helpers.
        AddAttributeColumn("Abutments", GetType(List(Of Structures.AbutmentData)), Nothing, DataColumnViewState.Invisible)
        AddAttributeColumn("Piers", GetType(List(Of Structures.PierData)), Nothing, DataColumnViewState.Invisible)
        AddAttributeColumn("Bridge Coefficients", GetType(List(Of Structures.BridgeCoefficientData)), Nothing, DataColumnViewState.Invisible)

        AddAttributeColumn("ComputedUnroundedRS", GetType(Double), llGroup, stateDebugMode)

        AddAttributeColumn("Station Offset", GetType(Single), Nothing, stateDebugMode)

        ' Cache filled on first use by GetTimeSeriesVariables.
        AddAttributeColumn("Time Series Variables", GetType(List(Of TimeSeriesVariable)), Nothing, DataColumnViewState.Invisible)
    End Sub

    ''' <summary>
    ''' See IGeometryLayer.HDFLoadFeatureTable()
    ''' </summary>
    ''' <param name="hr"></param>
    Protected Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable

        ' Nothing is read unless both the group and the Attributes dataset exist; otherwise the
        ' table keeps whatever it already held.
        If hr.ExistsAsGroup(HDFGroupName) AndAlso
            hr.ExistsAsDataset(AttributesDset) Then

            ' Polylines are read first so that FeatureCount, and with it the rows that
            ' ReadManagedColumns and the profile loops fill, reflects the stored features.
            HDF5Storage.ReadPolyFeatures(Me, hr, "Geometry/Structures/Centerline", False, False)
            'Read attributes
            ReadManagedColumns(hr, AttributesDset)

            ' With no features there are no profiles or bridge lists to attach.
            If FeatureCount = 0 Then
                Exit Sub
            End If
            ' Without the Table Info dataset the polylines and attributes stay loaded but no
            ' profiles or bridge lists are attached, and ErrorMessage records why.
            If Not hr.ExistsAsDataset(TablesDset) Then
                ErrorMessage = "Error loading structures: Table data not found."
                Exit Sub
            End If

            ' Compound columns are fetched by field name, so reading does not depend on the field
            ' order used when saving.
            Dim cds = hr.ReadCompoundDataset(TablesDset)

            ' Builds the field names as prefix & " (Index)" and prefix & " (Count)", which must
            ' match the names addPrefix writes in HDFSaveFeatureTable.
            Dim readPrefixSet = Sub(prefix As String, colName As String, dset As String)
                                    ReadSetProfiles(hr, dset, cds.GetColumn(Of Integer)(prefix & " (Index)"), cds.GetColumn(Of Integer)(prefix & " (Count)"), colName)
                                End Sub
            ' Each profile kind is paired with the point array it was saved into: profiles in
            ' Profile Data, Mannings in Mannings Data, the rating curve in Rating Curve Data.
            readPrefixSet("Centerline Profile", "Centerline Profile", ProfilesDset)
            readPrefixSet("US BR Profile", "Upstream BR Profile", ProfilesDset)
            readPrefixSet("DS BR Profile", "Downstream BR Profile", ProfilesDset)
            readPrefixSet("US BR Mann", "Upstream BR Mannings", MannDset)
            readPrefixSet("DS BR Mann", "Downstream BR Mannings", MannDset)
            readPrefixSet("US BR Weir Profile", "Upstream BR Weir Profile", ProfilesDset)
            readPrefixSet("DS BR Weir Profile", "Downstream BR Weir Profile", ProfilesDset)
            readPrefixSet("US BR Lid Profile", "Upstream BR Lid Profile", ProfilesDset)
            readPrefixSet("DS BR Lid Profile", "Downstream BR Lid Profile", ProfilesDset)
            readPrefixSet("US XS Profile", "Upstream XS Profile", ProfilesDset)
            readPrefixSet("DS XS Profile", "Downstream XS Profile", ProfilesDset)
            readPrefixSet("US XS Mann", "Upstream XS Mannings", MannDset)
            readPrefixSet("DS XS Mann", "Downstream XS Mannings", MannDset)
            readPrefixSet("RC", "Rating Curve", RatingCurveDset)

            ' Each collection comes back keyed by fid; a feature without an entry keeps a DBNull
            ' cell, which the getters turn into Nothing.
            Dim abutments = Structures.AbutmentData.ReadCollection(hr, HDFGroupName)
            Dim piers = Structures.PierData.ReadCollection(hr, HDFGroupName)
            Dim coefs = Structures.BridgeCoefficientData.ReadCollection(hr, HDFGroupName)

            For fid As Integer = 0 To FeatureCount - 1
                Dim dataAbutments As List(Of Structures.AbutmentData) = Nothing
                If abutments.TryGetValue(fid, dataAbutments) Then
                    SetAbutments(fid, dataAbutments)
                End If

                Dim dataPier As List(Of Structures.PierData) = Nothing
                If piers.TryGetValue(fid, dataPier) Then
                    SetPiers(fid, dataPier)
                End If

                Dim dataCoef As List(Of Structures.BridgeCoefficientData) = Nothing
                If coefs.TryGetValue(fid, dataCoef) Then
                    SetBridgeCoefs(fid, dataCoef)
                End If

                ' Profiles loaded from file are fixed in-memory values, so terrain tracking and
                ' auto update start off for every feature.
                SetTrackTerrain(fid, False)
                SetAutoUpdate(fid, False)
            Next

        End If


    End Sub
    ''' <summary>
    ''' Attaches one profile per feature from a point array, using the starts and counts taken from
    ''' Table Info. Missing fields or a missing point array leave the column untouched without
    ''' raising an error.
    ''' </summary>
    Private Sub ReadSetProfiles(hr As H5Reader, pointDataset As String, starts() As Integer, counts() As Integer, outProfileColumn As String)

        If starts Is Nothing OrElse counts Is Nothing OrElse Not hr.ExistsAsDataset(pointDataset) Then
            Exit Sub
        End If

        Dim pfData As Single(,) = Nothing
        hr.ReadDataset(pointDataset, pfData)
        Dim fCount = FeatureCount()
        ' The profile column is filled only when the number of profiles built equals FeatureCount;
        ' on any mismatch the column is left as it was, so a partial assignment cannot occur.
        Dim profiles = Profile.FromInfoValues(pfData, starts, counts)

        If fCount = profiles.Count Then
            ' Profile columns declared as IProfileInfo receive each profile wrapped in an
            ' InMemoryProfileInfo; a column of another type receives the Profile itself.
            If FeatureTable.Columns(outProfileColumn).DataType Is GetType(IProfileInfo) Then
                For fid As Integer = 0 To fCount - 1
                    FeatureRow(fid)(outProfileColumn) = New InMemoryProfileInfo(profiles(fid))
                Next
            Else
                For fid As Integer = 0 To fCount - 1
                    FeatureRow(fid)(outProfileColumn) = profiles(fid)
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes the layer into the Geometry/Structures group; an empty layer removes the group so
    ''' that no earlier structures remain in the file.
    ''' </summary>
    Protected Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        If Me.FeatureCount = 0 Then
            hw.Delete(HDFGroupName)
            Exit Sub
        End If

        hw.CreateGroup(HDFGroupName)

        ' Centerline polylines go first, matching the order in which HDFLoadFeatureTable reads
        ' them back.
        HDF5Storage.WritePolylineFeatures(Me, hw, "Geometry/Structures/Centerline")

        WriteManagedColumns(hw, AttributesDset)

        ' AddCompoundElement takes the values of each row by position, so the addPrefix order here
        ' must match the order of tab.Add calls in the loop below, pair for pair.
        Dim CDef As New H5Assist.Identifiers.CompoundTypeDefinition
        Dim addPrefix = Sub(prefix As String)
                            CDef.AddField(Of Integer)(prefix & " (Index)")
                            CDef.AddField(Of Integer)(prefix & " (Count)")
                        End Sub
        ' Fourteen prefixes give 28 integer fields per row: nine profile pairs, four Mannings
        ' pairs and the rating curve pair.
        addPrefix("Centerline Profile")
        addPrefix("US XS Profile")
        addPrefix("US BR Profile")
        addPrefix("US BR Weir Profile")
        addPrefix("US BR Lid Profile")
        addPrefix("DS XS Profile")
        addPrefix("DS BR Profile")
        addPrefix("DS BR Weir Profile")
        addPrefix("DS BR Lid Profile")
        addPrefix("US XS Mann")
        addPrefix("US BR Mann")
        addPrefix("DS XS Mann")
        addPrefix("DS BR Mann")
        addPrefix("RC")
        hw.Create1DCompoundDataset(TablesDset, 100, CDef)

        ' One index list, count list and value list per point dataset, so the indexes of profiles,
        ' Mannings and rating curves each count within their own array.
        Dim PFPointIndexes As New List(Of Integer)
        Dim MannPointIndexes As New List(Of Integer)
        Dim RCPointIndexes As New List(Of Integer)
        Dim PFPointCounts As New List(Of Integer)
        Dim MannPointCounts As New List(Of Integer)
        Dim RCPointCounts As New List(Of Integer)

        Dim PFvalues As New List(Of Single(,))
        Dim MannValues As New List(Of Single(,))
        Dim RCValues As New List(Of Single(,))

        Dim pfVals As Single(,)
        Dim mannVals As Single(,)
        Dim rcVals As Single(,)

        ' Builds one compound row per feature in fid order; row n of Table Info describes feature
        ' n, which the loader relies on when matching profiles to rows.
        For fid As Integer = 0 To FeatureCount - 1
            Dim tab As New List(Of Object)
            ' After each append, .Last reads the index and count at the end of the lists, which
            ' are recorded in the row next to the prefix they belong to.
            Profile.AppendInfoValues(GetProfile(fid), PFPointIndexes, PFPointCounts, PFvalues)
            tab.Add(PFPointIndexes.Last)
            tab.Add(PFPointCounts.Last)
            Profile.AppendInfoValues(GetCrossSectionUpstreamProfile(fid), PFPointIndexes, PFPointCounts, PFvalues)
            tab.Add(PFPointIndexes.Last)
            tab.Add(PFPointCounts.Last)
            Profile.AppendInfoValues(GetBridgeUpstreamProfile(fid), PFPointIndexes, PFPointCounts, PFvalues)
            tab.Add(PFPointIndexes.Last)
            tab.Add(PFPointCounts.Last)
            Profile.AppendInfoValues(GetBridgeUpstreamWeirProfile(fid), PFPointIndexes, PFPointCounts, PFvalues)
            tab.Add(PFPointIndexes.Last)
            tab.Add(PFPointCounts.Last)
            Profile.AppendInfoValues(GetBridgeUpstreamLidProfile(fid), PFPointIndexes, PFPointCounts, PFvalues)
            tab.Add(PFPointIndexes.Last)
            tab.Add(PFPointCounts.Last)
            Profile.AppendInfoValues(GetCrossSectionDownstreamProfile(fid), PFPointIndexes, PFPointCounts, PFvalues)
            tab.Add(PFPointIndexes.Last)
            tab.Add(PFPointCounts.Last)
            Profile.AppendInfoValues(GetBridgeDownstreamProfile(fid), PFPointIndexes, PFPointCounts, PFvalues)
            tab.Add(PFPointIndexes.Last)
            tab.Add(PFPointCounts.Last)
            Profile.AppendInfoValues(GetBridgeDownstreamWeirProfile(fid), PFPointIndexes, PFPointCounts, PFvalues)
            tab.Add(PFPointIndexes.Last)
            tab.Add(PFPointCounts.Last)
            Profile.AppendInfoValues(GetBridgeDownstreamLidProfile(fid), PFPointIndexes, PFPointCounts, PFvalues)
            tab.Add(PFPointIndexes.Last)
            tab.Add(PFPointCounts.Last)

            ' Mannings profiles go to their own lists, in the same upstream XS, upstream BR,
            ' downstream XS, downstream BR order as the addPrefix calls.
            Profile.AppendInfoValues(GetCrossSectionUpstreamMannings(fid), MannPointIndexes, MannPointCounts, MannValues)
            tab.Add(MannPointIndexes.Last)
            tab.Add(MannPointCounts.Last)
            Profile.AppendInfoValues(GetBridgeUpstreamMannings(fid), MannPointIndexes, MannPointCounts, MannValues)
            tab.Add(MannPointIndexes.Last)
            tab.Add(MannPointCounts.Last)
            Profile.AppendInfoValues(GetCrossSectionDownstreamMannings(fid), MannPointIndexes, MannPointCounts, MannValues)
            tab.Add(MannPointIndexes.Last)
            tab.Add(MannPointCounts.Last)
            Profile.AppendInfoValues(GetBridgeDownstreamMannings(fid), MannPointIndexes, MannPointCounts, MannValues)
            tab.Add(MannPointIndexes.Last)
            tab.Add(MannPointCounts.Last)


            ' The rating curve has its own lists and point array.
            Profile.AppendInfoValues(GetRatingCurve(fid), RCPointIndexes, RCPointCounts, RCValues)
            tab.Add(RCPointIndexes.Last)
            tab.Add(RCPointCounts.Last)

            hw.AddCompoundElement(TablesDset, tab.ToArray)

        Next
        ' The per-profile point arrays are merged into one array per dataset, in the order they
        ' were appended, so the recorded indexes address rows of the merged array.
        pfVals = Profile.MergePointList(PFvalues)
        mannVals = Profile.MergePointList(MannValues)
        rcVals = Profile.MergePointList(RCValues)
        ' An empty array is not written at all, which is why ReadSetProfiles first checks that the
        ' point dataset exists.
        If pfVals.Length > 0 Then
            hw.WriteArray(ProfilesDset, pfVals)
        End If
        If mannVals.Length > 0 Then
            hw.WriteArray(MannDset, mannVals)
        End If
        If rcVals.Length > 0 Then
            hw.WriteArray(RatingCurveDset, rcVals)
        End If

        ' Each collection is written with one entry per fid in feature order, taken from the row
        ' cells through the getters.
        Structures.AbutmentData.WriteCollection(hw, HDFGroupName, Enumerable.Range(0, FeatureCount).Select(Function(fid) GetAbutments(fid)).ToArray)
        Structures.PierData.WriteCollection(hw, HDFGroupName, Enumerable.Range(0, FeatureCount).Select(Function(fid) GetPiers(fid)).ToArray)
        Structures.BridgeCoefficientData.WriteCollection(hw, HDFGroupName, Enumerable.Range(0, FeatureCount).Select(Function(fid) GetBridgeCoefs(fid)).ToArray)

    End Sub

    ''' <summary>
    ''' Binary layout: the feature count, then per feature the polyline, the type, river, reach,
    ''' station and connection strings, width and two slopes, and the upstream then downstream type,
    ''' river, reach, station and SA/2D strings. The shared Stream function must read exactly this
    ''' sequence, since the layout carries no field tags.
    ''' </summary>
    Public Sub Stream(bw As System.IO.BinaryWriter)
        bw.Write(Me.FeatureCount)
        For fid As Integer = 0 To FeatureCount - 1
            GetPolyline(fid).Stream(bw)
            WriteString(bw, GetStructureType(fid))
            WriteString(bw, Me.GetRiverName(fid))
            WriteString(bw, Me.GetReachName(fid))
            WriteString(bw, Me.GetRiverStationName(fid))
            WriteString(bw, GetConnectionName(fid))
            ' Width and slopes are written as Single; an empty cell comes through as NaN from the
            ' getters.
            bw.Write(GetWidth(fid))
            bw.Write(GetWeirUSSlope(fid))
            bw.Write(GetWeirDSSlope(fid))
            WriteString(bw, GetUSType(fid))
            WriteString(bw, GetUSRiverName(fid))
            WriteString(bw, GetUSReachName(fid))
            WriteString(bw, GetUSRiverStationName(fid))
            WriteString(bw, GetUSSA2DName(fid))
            WriteString(bw, GetDSType(fid))
            WriteString(bw, GetDSRiverName(fid))
            WriteString(bw, GetDSReachName(fid))
            WriteString(bw, GetDSRiverStationName(fid))
            WriteString(bw, GetDSSA2DName(fid))
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds a layer from the bytes written by the instance Stream method, in the same field
    ''' order.
    ''' </summary>
    Public Shared Function Stream(br As System.IO.BinaryReader, geom As RASGeometry) As StructureLayer
        Dim weirLayer As New StructureLayer(geom)
        ' Starting from an empty table makes the first AddFeature create row 0, so the loop
        ' counter matches each new row.
        weirLayer.InitializeEmptyFeatureTable()
        ' Table reloads and feature-changed notifications are suppressed while features are added
        ' one by one.
        weirLayer.SuppressTableReload(True)
        weirLayer.SuppressFeatureChanged(True)
        ' A VB For loop evaluates its bound once, so the feature count is read exactly once,
        ' before the first polyline.
        For fid As Integer = 0 To br.ReadInt32 - 1
            Dim pl = RasMapperLib.Polyline.Stream(br)
            ' The feature is added before the setters run, because each setter writes
            ' FeatureRow(fid) and needs that row to exist.
            weirLayer.AddFeature(pl)
            weirLayer.SetStructureType(fid, ReadString(br))
            weirLayer.SetRiverName(fid, ReadString(br))
            weirLayer.SetReachName(fid, ReadString(br))
            weirLayer.SetRiverStationName(fid, ReadString(br))
            weirLayer.SetConnectionName(fid, ReadString(br))
            ' Read into the Weir Width column, the same column GetWidth supplied when writing.
            weirLayer.SetWeirWidth(fid, br.ReadSingle)
            weirLayer.SetWeirUSSlope(fid, br.ReadSingle)
            weirLayer.SetWeirDSSlope(fid, br.ReadSingle)
            weirLayer.SetUSType(fid, ReadString(br))
            weirLayer.SetUSRiverName(fid, ReadString(br))
            weirLayer.SetUSReachName(fid, ReadString(br))
            weirLayer.SetUSRiverStationName(fid, ReadString(br))
            weirLayer.SetUSSA2DName(fid, ReadString(br))
            weirLayer.SetDSType(fid, ReadString(br))
            weirLayer.SetDSRiverName(fid, ReadString(br))
            weirLayer.SetDSReachName(fid, ReadString(br))
            weirLayer.SetDSRiverStationName(fid, ReadString(br))
            weirLayer.SetDSSA2DName(fid, ReadString(br))
        Next
        Return weirLayer
    End Function

    ''' <summary>
    ''' Adds the width plot option, created with False, to the base static options.
    ''' </summary>
    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim po = MyBase.GetStaticPlotOptions
        po.Add(New PlotOption(sPlotWidth, "", False))
        Return po
    End Function
    ''' <summary>
    ''' Adds the same width option to the base default options.
    ''' </summary>
    Public Overrides Function GetDefaultPlotOptions() As List(Of PlotOption)
        Dim po = MyBase.GetDefaultPlotOptions
        po.Add(New PlotOption(sPlotWidth, "", False))
        Return po
    End Function

    ''' <summary>
    ''' Assigns 2D mesh cells to the features of another layer. Each feature of lyr is tied by
    ''' TryGetStructureIndex to a structure row of this layer, whose US and DS meshes supply the
    ''' cells under the feature's upstream and downstream segments. Errors are reported and
    ''' processing goes on; the result is True only when no feature reported an error.
    ''' </summary>
    Public Function ComputeSetConnectivity(Of T As {Structures.IStructurePolylineLayer, PolylineFeatureLayer})(lyr As T, Optional prog As Utility.Progress.ProgressReporter = Nothing) As Boolean
        ' A no-op reporter lets the loop call ReportError without null checks.
        If prog Is Nothing Then prog = Utility.Progress.ProgressReporter.None()
        Dim anyErrors As Boolean = False
        For fid As Integer = 0 To lyr.FeatureCount - 1

            Dim structureIndex = lyr.TryGetStructureIndex(fid)
            ' Without a structure index the feature's cell lists are left untouched.
            If structureIndex = -1 Then
                prog.ReportError("Structure Index not found when computing connectivity for: " & lyr.GetFeatureName(fid))
                anyErrors = True
                Continue For
            End If

            ' Features that do not need geospatial connectivity get both lists cleared, and this
            ' is not an error.
            If Not lyr.ShouldProcessGeospatialHwTwConnectivity(fid) Then
                lyr.SetUSCellList(fid, Nothing)
                lyr.SetDSCellList(fid, Nothing)
                Continue For
            End If

            ' A feature that needs connectivity but has no valid polyline gets its lists cleared
            ' and counts as an error.
            If Not RasMapperLib.Polyline.IsValidPolyline(lyr.GetPolyline(fid)) Then
                lyr.SetUSCellList(fid, Nothing)
                lyr.SetDSCellList(fid, Nothing)
                prog.ReportError("Structure needs geospatial Hw Tw connectivity but no polyline was found for: " & lyr.GetFeatureName(fid))
                anyErrors = True
                Continue For
            End If

            ' Meshes come from this layer's structure row, not from lyr; either is Nothing unless
            ' that side's type is "2D" and the named 2D area exists.
            Dim usMesh = Me.GetStructureUSMesh(structureIndex)
            Dim dsMesh = Me.GetStructureDSMesh(structureIndex)

            Dim usCells As List(Of MeshFV2D.ProfileCellRange) = Nothing
            If usMesh IsNot Nothing Then
                Dim usSeg = lyr.GetUSSegment(fid)
                usCells = usMesh.CellsUnderSegment(usSeg)
                ' Sums the station ranges of the cells found and compares the sum with the segment
                ' length. For a 50.0 segment with cells covering 0 to 20 and 20 to 49.5, the sum
                ' is 49.5, the gap 0.5 exceeds 0.001, and an error is reported, though the cells
                ' found are still stored.
                If Math.Abs(usCells.Sum(Function(ll) ll.StationEnd - ll.StationStart) - usSeg.Length) > 0.001 Then
                    prog.ReportError(lyr.GetFeatureName(fid) & " on structure " & Me.GetFeatureName(structureIndex) & " does not entirely intersect the upstream area " & Me.GetUSSA2DName(structureIndex))
                    anyErrors = True
                End If
            End If

            Dim dsCells As List(Of MeshFV2D.ProfileCellRange) = Nothing
            If dsMesh IsNot Nothing Then
                Dim dsSeg = lyr.GetDSSegment(fid)
                dsCells = dsMesh.CellsUnderSegment(dsSeg)
                ' Same coverage check on the downstream side against the downstream 2D area.
                If Math.Abs(dsCells.Sum(Function(ll) ll.StationEnd - ll.StationStart) - dsSeg.Length) > 0.001 Then
                    prog.ReportError(lyr.GetFeatureName(fid) & " on structure " & Me.GetFeatureName(structureIndex) & " does not entirely intersect the downstream area " & Me.GetDSSA2DName(structureIndex))
                    anyErrors = True
                End If
            End If

            ' Stored even after a coverage error; a side without a mesh gets Nothing.
            lyr.SetUSCellList(fid, usCells)
            lyr.SetDSCellList(fid, dsCells)

        Next

        Return Not anyErrors

    End Function

    ''' <summary>
    ''' Looks up a value for a given rise from one of two fixed point tables: chrt equal to 34 or 35
    ''' selects the first table, any other value the second. Both tables start at (0, 0) and rise in
    ''' X, and the result is whatever p.Query gives for rise against the chosen table.
    ''' </summary>
    Public Function PipeArchSpan(rise As Single, chrt As Int64) As Single
        Dim p As New Profile
        If chrt = 34 Or chrt = 35 Then
            p.Add(New Point2D(0, 0))
            p.Add(New Point2D(0.916, 1.5))
            p.Add(New Point2D(1.083, 1.833))
            p.Add(New Point2D(1.333, 2.0833))
            p.Add(New Point2D(1.5, 2.417))
            p.Add(New Point2D(1.833, 3.0))
            p.Add(New Point2D(2.25, 3.583))
            p.Add(New Point2D(2.583, 4.167))
            p.Add(New Point2D(3.0, 4.833))
            p.Add(New Point2D(3.333, 5.471))
            p.Add(New Point2D(3.666, 6.0))
            p.Add(New Point2D(4.5833, 6.0833))
            p.Add(New Point2D(4.75, 6.3333))
            p.Add(New Point2D(4.9167, 6.75))
            p.Add(New Point2D(5.0833, 7.0))
            p.Add(New Point2D(5.25, 7.25))
            p.Add(New Point2D(5.4167, 7.6667))
            p.Add(New Point2D(5.5833, 7.9167))
            p.Add(New Point2D(5.75, 8.1667))
            p.Add(New Point2D(5.9167, 8.5833))
            p.Add(New Point2D(6.0833, 8.8333))
            p.Add(New Point2D(6.25, 9.3333))
            p.Add(New Point2D(6.4167, 9.5))
            p.Add(New Point2D(6.5833, 9.75))
            p.Add(New Point2D(6.75, 10.25))
            p.Add(New Point2D(6.9167, 10.6667))
            p.Add(New Point2D(7.0833, 10.9167))
            p.Add(New Point2D(7.25, 11.4167))
            p.Add(New Point2D(7.4167, 11.5833))
            p.Add(New Point2D(7.5833, 11.8333))
            p.Add(New Point2D(7.75, 12.3333))
            p.Add(New Point2D(7.9167, 12.5))
            p.Add(New Point2D(8.0833, 12.6667))
            p.Add(New Point2D(8.3333, 12.8333))
            p.Add(New Point2D(8.4167, 13.4167))
            p.Add(New Point2D(8.5833, 13.9167))
            p.Add(New Point2D(8.75, 14.0833))
            p.Add(New Point2D(8.9167, 14.25))
            p.Add(New Point2D(9.0833, 14.8333))
            p.Add(New Point2D(9.25, 15.3333))
            p.Add(New Point2D(9.4167, 15.5))
            p.Add(New Point2D(9.5833, 15.6667))
            p.Add(New Point2D(9.8333, 15.8333))
            p.Add(New Point2D(9.9167, 16.4167))
            p.Add(New Point2D(10.0833, 16.5833))
        Else
            p.Add(New Point2D(0, 0))
            p.Add(New Point2D(9.3333, 13.25))
            p.Add(New Point2D(9.5, 13.5))
            p.Add(New Point2D(9.6667, 14.0))
            p.Add(New Point2D(9.8333, 14.1667))
            p.Add(New Point2D(10.0, 14.4167))
            p.Add(New Point2D(10.1667, 14.9167))
            p.Add(New Point2D(10.3333, 15.3333))
            p.Add(New Point2D(10.5, 15.5833))
            p.Add(New Point2D(10.6667, 15.8333))
            p.Add(New Point2D(10.8333, 16.25))
            p.Add(New Point2D(11.0, 16.5))
            p.Add(New Point2D(11.1667, 17.0))
            p.Add(New Point2D(11.3333, 17.1667))
            p.Add(New Point2D(11.5, 17.4167))
            p.Add(New Point2D(11.6667, 17.9167))
            p.Add(New Point2D(11.8333, 18.0833))
            p.Add(New Point2D(12.0, 18.5833))
            p.Add(New Point2D(12.1667, 18.75))
            p.Add(New Point2D(12.3333, 19.25))
            p.Add(New Point2D(12.5, 19.5))
            p.Add(New Point2D(12.6667, 19.6667))
            p.Add(New Point2D(12.8333, 19.9167))
            p.Add(New Point2D(13.0, 20.4167))
            p.Add(New Point2D(13.1667, 20.5833))
        End If

        Return p.Query(rise)
    End Function


    ''' <summary>
    ''' Returns the river station that a given point should have. Assumes that the structure is not superimposing on top of an existing cross-section.
    ''' </summary>
    ''' <param name="fid"></param>
    ''' <param name="pt"></param>
    ''' <param name="usXSID"></param>
    ''' <param name="dsXSID"></param>
    ''' <param name="errorMessage"></param>
    ''' <param name="xsIDsToIgnore"></param>
    ''' <returns></returns>
    Public Function FindBoundingRiverStationWithPoint(fid As Integer, pt As PointM, ByRef usXSID As Integer, ByRef dsXSID As Integer, Optional ByRef errorMessage As String = "", Optional xsIDsToIgnore As HashSet(Of Integer) = Nothing) As Double
        ' Needs the cross-section interpolation surface. If it cannot be built, the message is
        ' appended to errorMessage, which keeps any earlier text, and -1 is returned without
        ' assigning usXSID or dsXSID.
        If Not Geometry.XSInterpolationSurface.EnsureInterpolationSurface Then
            errorMessage &= "Cannot generate interpolation surface."
            Return -1
        End If

        ' Tracks the perimeter edge nearest to pt, across all candidate TINs, together with the
        ' TIN it belongs to.
        Dim minDistance As Double = Double.MaxValue
        Dim minSeg As New SegmentM
        Dim minItem As Integer = -1

        Dim isurf = Geometry.XSInterpolationSurface
        Dim tinSidx = isurf.GetTinPerimeterSpatialIndex

        If tinSidx IsNot Nothing Then
            ' The search distance is 1000 in project units; under SI units it becomes 1000 *
            ' 0.3048 = 304.8.
            Dim searchDistance As Single = 1000   'Use a larger search distance for RS rounding.
            If SharedData.Units = SharedData.EnumUnits.SIUnits Then searchDistance *= 0.3048F
            ' Candidates come from the TIN perimeter spatial index inside this structure's
            ' geometry offset by the search distance; each hit is a tuple of TIN, triangle and
            ' edge.
            For Each triRef In tinSidx.GetElements(Me(fid).GetOffsetPolygon(searchDistance))
                ' TINs whose upstream or downstream cross-section id is in xsIDsToIgnore are
                ' skipped, so a caller can exclude particular cross sections from the bracket.
                If xsIDsToIgnore IsNot Nothing Then
                    If xsIDsToIgnore.Contains(isurf.GetUpstreamXSID(triRef.Item1)) OrElse
                            xsIDsToIgnore.Contains(isurf.GetDownstreamXSID(triRef.Item1)) Then
                        Continue For
                    End If
                End If

                Dim tri = isurf.Tin(triRef.Item1).Triangle(triRef.Item2)
                Dim p0 = tri.EdgePoint0(triRef.Item3)
                Dim p1 = tri.EdgePoint1(triRef.Item3)

                ' Edge endpoints are PointM values, and their Z later serves as the interpolation
                ' weight between the two cross sections.
                Dim seg As New SegmentM(isurf.Tin(triRef.Item1).PointM(p0), isurf.Tin(triRef.Item1).PointM(p1))
                Dim d = seg.DistanceToPoint(pt)
                ' Strict less-than keeps the first edge found when two are equally close.
                If d < minDistance Then
                    minItem = triRef.Item1
                    minDistance = d
                    minSeg = seg
                End If
            Next
        End If

        ' With no edge inside the search area both ids become -1 and the result is -1.
        If minItem <> -1 Then
            usXSID = isurf.GetUpstreamXSID(minItem)
            dsXSID = isurf.GetDownstreamXSID(minItem)
        Else
            usXSID = -1
            dsXSID = -1
            Return -1
        End If

        ' Z of the nearest point on the edge: by the formula below, a weight of 1 gives the
        ' upstream station and 0 the downstream station.
        Dim weight = minSeg.NearestPoint(pt).Z

        Dim usRS As Double
        ' A station name that does not parse becomes NaN, which carries through to a NaN result;
        ' NaN never compares equal, so neither nudge below applies.
        If Not Double.TryParse(Geometry.XS.GetRiverStationName(usXSID), usRS) Then usRS = Double.NaN

        Dim dsRS As Double
        If Not Double.TryParse(Geometry.XS.GetRiverStationName(dsXSID), dsRS) Then dsRS = Double.NaN

        ' With usRS 1000, dsRS 900 and weight 0.25 the rough station is 1000 - 100 * 0.75 = 925,
        ' before rounding.
        Dim roughRS = usRS - (usRS - dsRS) * (1 - weight)
        roughRS = RASXS.ComputeAppropriateRiverStationRounding(roughRS, usRS, dsRS)
        ' Keeps the result off the bounding stations: a rounded value of 1000 becomes 999.999, and
        ' one equal to 900 becomes 900.001.
        If roughRS = usRS Then
            roughRS -= 0.001
        End If
        If roughRS = dsRS Then
            roughRS += 0.001
        End If
        Return roughRS
    End Function
    ''' <summary>
    ''' Returns the structure's Connection Name if available, otherwise returns River + Reach + Station name
    ''' </summary>
    ''' <param name="fid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetFeatureName(fid As Integer) As String
        Dim cName = GetConnectionName(fid)
        If Not String.IsNullOrEmpty(cName) Then
            Return cName
        End If

        Return Me.GetRiverName(fid) & " " & Me.GetReachName(fid) & " " & Me.GetRiverStationName(fid)
    End Function

    Public Overrides Sub SetFeatureName(fid As Integer, newName As String)
        ' Only "Connection" features are renamed; for the others the name comes from river, reach
        ' and station, so the call does nothing.
        If GetStructureType(fid) = "Connection" Then
            Me.SetConnectionName(fid, newName)
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Uses the node name when there is one, otherwise the base label.
    ''' </summary>
    Public Overrides Function GetFeatureDisplayLabel(fid As Integer) As String
        If Not String.IsNullOrEmpty(GetNodeName(fid)) Then
            Return GetNodeName(fid)
        Else
            Return MyBase.GetFeatureDisplayLabel(fid)
        End If
    End Function

    ''' <summary>
    ''' Builds "Type: river reach station connection" and trims the ends, so type "Lateral" with
    ''' river "Big", reach "Lower", station "1500" and no connection gives "Lateral: Big Lower
    ''' 1500". Empty middle parts still leave double spaces.
    ''' </summary>
    Protected Friend Overrides Function GetCMSTitle(fid As Integer) As String
        Dim si = Me.GetStructureIdentifier(fid)
        Return Me.GetStructureType(fid) & ": " & (si.River & " " & si.Reach & " " & si.RiverStation & " " & si.Connection).Trim
    End Function

    ''' <summary>
    ''' Column group captions; sModeGroup also serves as the second name of the "Structure Type"
    ''' column.
    ''' </summary>
    Public Const sWeirGatesCulvertsORCOTS As String = "Weir, Gates, Culverts, Outlet RC and Outlet TS"
    Public Const sLinearRouting As String = "Linear Routing"
    Public Const s2DBridge As String = "Bridge (Internal to 2D Flow Area)"
    Public Const sModeGroup As String = "Mode"
    Public Const sGeoSpatialRelevantGroup As String = "Geospatial Relevant"
    Public Const sOtherStructureInformation As String = "Other Structure Information"

    Public Const sUpstreamInfoGroup As String = "Upstream Information"
    Public Const sDownstreamInfoGroup As String = "Downstream Information"
    Public Const sWeirInfoGroup As String = "Weir Information"
    Public Const sLSWeirInfoGroup As String = "LS Weir Information"

    ''' <summary>
    ''' Recomputes river stations for the structures that sit on a river, computing a
    ''' user-stationing map per river first. Lateral and connection features are not touched.
    ''' </summary>
    Public Sub ComputeSetRRRSAll(Optional ByRef rivMap As RiverMap = Nothing)
        Dim stationer As Dictionary(Of String, UserStationingComputer) = Geometry.XS.GetMappedUserStationing(Enumerable.Range(0, FeatureCount).ToList, rivMap)
        ' The Using block disposes the wait cursor when the loop ends, including when it exits by
        ' an exception.
        Using New WaitCursor(SharedData.RasMapper)
            SharedData.ReportMessage("Computing River Stations...", False, False)

            For rsidx As Integer = 0 To FeatureCount - 1
                ' Only these four type strings are processed; the comparison is exact and
                ' case-sensitive.
                If Me.GetStructureType(rsidx) = "Bridge" OrElse
                        Me.GetStructureType(rsidx) = "Culvert" OrElse
                        Me.GetStructureType(rsidx) = "Multiple Opening" OrElse
                        Me.GetStructureType(rsidx) = "Inline" Then

                    'Compute
                    Dim stationerComputer As UserStationingComputer = Nothing
                    ' TryGetValue leaves the computer Nothing when the river has no stationing
                    ' entry, and Nothing is passed on to ComputeSetRRRSInternal.
                    stationer.TryGetValue(Me.GetRiverName(rsidx), stationerComputer)
                    RASXS.ComputeSetRRRSInternal(Of StructureLayer)(Me, rsidx, False, stationerComputer, rivMap)
                End If
            Next
            SharedData.ReportMessage("Computing River Stations... done", True, False)
        End Using
    End Sub

    ''' <summary>
    ''' Fills one start and one end station per feature for profile index profileIdx. Both arrays
    ''' stay Nothing when there are no features or the geometry is not a result file; otherwise each
    ''' entry starts at NaN and keeps it unless every step below succeeds for that feature.
    ''' </summary>
    Private Sub ReadAllBreachesStartEnd(profileIdx As Integer, ByRef breachStartStation As Single(), ByRef breachEndStation As Single())

        breachStartStation = Nothing
        breachEndStation = Nothing

        If FeatureCount = 0 OrElse Not Me.Geometry.IsResultFile Then
            Exit Sub
        End If

        ReDim breachStartStation(FeatureCount - 1)
        ReDim breachEndStation(FeatureCount - 1)

        For fid As Integer = 0 To FeatureCount - 1
            breachStartStation(fid) = Single.NaN
            breachEndStation(fid) = Single.NaN
        Next

        ' One reader on the layer's source file serves all features.
        Using hfi As New H5Reader(SourceFilename)

            For fid As Integer = 0 To FeatureCount - 1
                Dim sDset As String = GetStructureVariablesDataset(fid)
                Dim brkDset As String = GetBreachingVariablesDataset(fid)

                Dim pl = GetPolyline(fid)
                ' Skips features without a valid polyline or without either the structure or the
                ' breaching dataset.
                If Not RasMapperLib.Polyline.IsValidPolyline(pl) OrElse
                        Not hfi.ExistsAsDataset(sDset) OrElse
                        Not hfi.ExistsAsDataset(brkDset) Then
                    'Structure and Breaching datasets must exist.
                    Continue For
                End If
                Dim weirStructStartSta As Single = 0
                Dim weirBreachingStartSta As Single = 0
                ' Both attributes must be present; a missing one skips the feature.
                If Not hfi.TryReadAttributeScalar(sDset, "Starting Weir Sta", weirStructStartSta) OrElse Not hfi.TryReadAttributeScalar(brkDset, "Centerline Breach", weirBreachingStartSta) Then
                    Continue For
                End If
                ' A NaN centerline breach means no breach position, so the feature keeps NaN here,
                ' unlike TryReadBreachStartEnd, which treats it as 0.
                If Single.IsNaN(weirBreachingStartSta) Then
                    Continue For
                End If

                Dim brkTSV = Me.ReadBreachingVariables(fid, hfi)
                If brkTSV.IsNullOrEmpty Then
                    Continue For
                End If
                Dim bottomWidthVar = brkTSV.FirstOrDefault(Function(tsv) tsv.VariableName = "Bottom-Width")
                ' Skips when there is no "Bottom-Width" series or it has no entry at profileIdx.
                If bottomWidthVar Is Nothing OrElse bottomWidthVar.TimeSeries.IsNullOrEmpty OrElse bottomWidthVar.TimeSeries.Count <= profileIdx Then
                    Continue For
                End If
                Dim bottomWidth = bottomWidthVar.TimeSeries(profileIdx)
                ' A NaN or non-positive width means no open breach at this profile.
                If Single.IsNaN(bottomWidth) OrElse bottomWidth <= 0 Then
                    Continue For
                End If

                ' Centers the bottom width on the breach position measured from the weir start:
                ' centerline 500, weir start 200 and width 40 give 280 to 320.
                breachStartStation(fid) = weirBreachingStartSta - weirStructStartSta - 0.5F * bottomWidth
                breachEndStation(fid) = weirBreachingStartSta - weirStructStartSta + 0.5F * bottomWidth
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Single-feature form of ReadAllBreachesStartEnd. It returns False and leaves both ByRef
    ''' values unchanged on any failure, and opens the source file on each call.
    ''' </summary>
    Friend Function TryReadBreachStartEnd(fid As Integer, profileIdx As Integer, ByRef breachStartStation As Single, ByRef breachEndStation As Single) As Boolean
        Dim sDset As String = GetStructureVariablesDataset(fid)
        Dim brkDset As String = GetBreachingVariablesDataset(fid)

        Dim pl = GetPolyline(fid)
        If Not RasMapperLib.Polyline.IsValidPolyline(pl) Then
            Return False
        End If

        Using hfi As New H5Reader(SourceFilename)
            If Not hfi.ExistsAsDataset(sDset) Then
                'Structure dataset must exist.
                Return False
            End If

            If Not hfi.ExistsAsDataset(brkDset) Then
                'Breaching variables were not computed
                Return False
            End If


            Dim weirStructStartSta As Single = 0
            Dim weirBreachingStartSta As Single = 0
            If Not hfi.TryReadAttributeScalar(sDset, "Starting Weir Sta", weirStructStartSta) OrElse Not hfi.TryReadAttributeScalar(brkDset, "Centerline Breach", weirBreachingStartSta) Then
                Return False
            End If
            ' A NaN centerline is taken as 0, so with weir start 200 and width 40 the result is
            ' -220 to -180 instead of a rejection.
            If Single.IsNaN(weirBreachingStartSta) Then
                weirBreachingStartSta = 0
            End If

            Dim brkTSV = Me.ReadBreachingVariables(fid, hfi)
            If brkTSV.IsNullOrEmpty Then
                Return False
            End If

            Dim bottomWidthVar = brkTSV.FirstOrDefault(Function(tsv) tsv.VariableName = "Bottom-Width")
            If bottomWidthVar Is Nothing Then
                Return False
            End If

            ' The series must reach profileIdx; a shorter or empty series returns False.
            If bottomWidthVar.TimeSeries.IsNullOrEmpty OrElse bottomWidthVar.TimeSeries.Count <= profileIdx Then
                Return False
            End If

            Dim bottomWidth = bottomWidthVar.TimeSeries(profileIdx)

            If Single.IsNaN(bottomWidth) Then
                Return False
            End If
            If bottomWidth <= 0 Then
                Return False
            End If

            ' Same centering as the all-features version: (centerline - weir start) ± half the
            ' bottom width.
            breachStartStation = weirBreachingStartSta - weirStructStartSta - 0.5F * bottomWidth
            breachEndStation = weirBreachingStartSta - weirStructStartSta + 0.5F * bottomWidth
            Return True
        End Using

    End Function

    ''' <summary>
    ''' Returns Nothing when the geometry is not a result file or the dataset is absent, because the
    ''' private overload then leaves data unassigned.
    ''' </summary>
    Public Function ReadSegmentedFlowHydrograph(fid As Integer, Optional outputBlock As String = "") As Single(,) Implements IFlowHydrograph.ReadSegmentedFlowHydrograph

        Dim data As Single(,) = Nothing
        ReadSegmentedFlowHydrograph(fid, data, outputBlock)
        Return data

    End Function

    ''' <summary>
    ''' Returns the "Total Flow" series from the chosen output block. An empty block or "Base
    ''' Output" reads base results, the two DSS names read their blocks, and any other block returns
    ''' Nothing.
    ''' </summary>
    Public Function ReadAggregatedFlowHydrograph(fid As Integer, Optional outputBlock As String = "") As Single() Implements IFlowHydrograph.ReadAggregatedFlowHydrograph
        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        If Not SourceFileExists Then
            Return Nothing
        End If

        Dim tsvVars As List(Of TimeSeriesVariable) = Nothing
        If outputBlock.RoughlyEquals("Base Output") OrElse String.IsNullOrEmpty(outputBlock) Then
            tsvVars = ReadResultVariables(fid)
        ElseIf outputBlock.RoughlyEquals("DSS Hydrograph Output") Then
            tsvVars = ReadResultVariables_DSSHydrograph(fid)
        ElseIf outputBlock.RoughlyEquals("DSS Profile Output") Then
            tsvVars = ReadResultVariables_DSSProfile(fid)
        Else
            Return Nothing
        End If

        If tsvVars Is Nothing Then
            Return Nothing
        End If

        ' The null-conditional gives Nothing when no variable is named "Total Flow".
        Return tsvVars.FirstOrDefault(Function(tsv) tsv.VariableName.RoughlyEquals("Total Flow"))?.TimeSeries

    End Function

    ''' <summary>
    ''' Returns 0 when there is no geometry or no results, rather than asking the results object.
    ''' </summary>
    Public Function GetOutputTimestepInSeconds(Optional outputBlock As String = "") As Single Implements IFlowHydrograph.GetOutputTimestepInSeconds
        If Me.Geometry Is Nothing OrElse Me.Geometry.Results Is Nothing Then Return 0
        Return Me.Geometry.Results.GetOutputTimestepInSeconds(outputBlock)
    End Function

    ''' <summary>
    ''' Picks the flow-segment dataset: an internal connection uses its US SA/2D name plus the
    ''' feature name, any other connection the feature name alone, and a non-connection the lateral
    ''' structure path.
    ''' </summary>
    Private Sub ReadSegmentedFlowHydrograph(fid As Integer, ByRef data As Single(,), Optional outputBlock As String = "")
        If Not Geometry.IsResultFile Then
            Exit Sub
        End If

        Using hr As New H5Reader(Geometry.Results.SourceFilename)
            Dim hDset = ""
            If IsConnection(fid) Then
                If IsConnectionInternal(fid) Then
                    hDset = ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.FlowSegments(Me.GetUSSA2DName(fid), Me.GetFeatureName(fid))
                Else
                    hDset = ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.FlowSegments(Me.GetFeatureName(fid))
                End If
            Else
                hDset = ResultsDatasets.Unsteady.TimeSeriesOutput.LateralStructures.FlowSegments(Me.GetFeatureName(fid))
            End If

            ' A named block replaces the "Base Output" segment; a path without that segment is
            ' left unchanged.
            If Not String.IsNullOrEmpty(outputBlock) Then
                hDset = hDset.Replace("Base Output", outputBlock)
            End If

            If hr.ExistsAsDataset(hDset) Then
                hr.ReadDataset(hDset, data)
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Reads the property tables named by the feature's group name from the geometry file and
    ''' returns Nothing when the group name or any group or dataset is missing. Each Info row holds
    ''' a start row and a count in Values, whose first two columns become the tuple items.
    ''' </summary>
    Public Function ReadSubmergedTW(fid As Integer) As List(Of Tuple(Of Single, Single)())
        Dim lyrName = GetGroupName(fid)
        If String.IsNullOrEmpty(lyrName) Then
            Return Nothing
        End If

        Using hrdr As New H5Reader(Geometry.SourceFilename)

            Dim hPropGroup = "Geometry/Structures/Property Tables"
            If Not hrdr.ExistsAsGroup(hPropGroup) Then
                Return Nothing
            End If

            Dim hTablesGroup = hPropGroup & "/" & lyrName
            If Not hrdr.ExistsAsGroup(hTablesGroup) Then
                Return Nothing
            End If

            Dim hInfoDset = hTablesGroup & "/" & "Info"
            Dim hValuesDset = hTablesGroup & "/" & "Values"

            If Not hrdr.ExistsAsDataset(hInfoDset) OrElse Not hrdr.ExistsAsDataset(hValuesDset) Then
                Return Nothing
            End If

            Dim infoDims = hrdr.GetDatasetDimensions(hInfoDset)
            Dim info = hrdr.ReadRows(Of Integer)(hInfoDset, 0, CInt(infoDims(0)))
            Dim valDim = hrdr.GetDatasetDimensions(hValuesDset)
            Dim values = hrdr.ReadRows(Of Single)(hValuesDset, 0, CInt(valDim(0)))

            Dim result As New List(Of Tuple(Of Single, Single)())
            ' An Info row of (10, 3) gives tuples from Values rows 10, 11 and 12; a count of 0
            ' gives an empty array, since Dim list(-1) declares zero elements.
            For i = 0 To info.GetLength(0) - 1
                Dim list(info(i, 1) - 1) As Tuple(Of Single, Single)
                Dim st As Integer = info(i, 0)
                For j = 0 To list.Length - 1
                    list(j) = New Tuple(Of Single, Single)(values(st + j, 0), values(st + j, 1))
                Next
                result.Add(list)
            Next
            Return result

        End Using

    End Function

    ''' <summary>
    ''' Base structure variables. The path comes from GetStructureVariablesDataset, which throws
    ''' NotImplementedException for non-connection types other than Inline and Lateral.
    ''' </summary>
    Public Function ReadResultVariables(fid As Integer) As List(Of TimeSeriesVariable)
        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        Return Me.ReadVariableUnitDataset(Geometry.Results.SourceFilename, Me.GetStructureVariablesDataset(fid))
    End Function

    ''' <summary>
    ''' An open reader passed in is reused; otherwise the dataset is read from the results file by
    ''' name.
    ''' </summary>
    Public Function ReadLeveeBreaching(fid As Integer, Optional h5r As H5Reader = Nothing) As List(Of TimeSeriesVariable)

        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        If h5r Is Nothing Then
            Return Me.ReadVariableUnitDataset(Geometry.Results.SourceFilename, Me.GetLeveeBreachingDataset(fid))
        Else
            Return Me.ReadVariableUnitDataset(h5r, Me.GetLeveeBreachingDataset(fid))
        End If
    End Function

    ''' <summary>
    ''' Same pattern as ReadLeveeBreaching, for the breaching variables path.
    ''' </summary>
    Public Function ReadBreachingVariables(fid As Integer, Optional h5r As H5Reader = Nothing) As List(Of TimeSeriesVariable)

        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        If h5r Is Nothing Then
            Return Me.ReadVariableUnitDataset(Geometry.Results.SourceFilename, Me.GetBreachingVariablesDataset(fid))
        Else
            Return Me.ReadVariableUnitDataset(h5r, Me.GetBreachingVariablesDataset(fid))
        End If
    End Function

    Public Function ReadWeirVariables(fid As Integer) As List(Of TimeSeriesVariable)
        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        Return Me.ReadVariableUnitDataset(Geometry.Results.SourceFilename, Me.GetWeirVariablesDataset(fid))
    End Function

    ''' <summary>
    ''' GetResultVariablesDataset already points at the DSS hydrograph block and gives bridges,
    ''' culverts and multiple openings their own paths.
    ''' </summary>
    Public Function ReadResultVariables_DSSHydrograph(fid As Integer) As List(Of TimeSeriesVariable)
        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        Dim dataset As String = GetResultVariablesDataset(fid)
        Return Me.ReadVariableUnitDataset(Geometry.Results.SourceFilename, dataset)
    End Function

    ''' <summary>
    ''' The DSS readers take the base path and replace its "Base Output" segment; a path without
    ''' that segment reads the base data unchanged.
    ''' </summary>
    Public Function ReadLeveeBreaching_DSSHydrograph(fid As Integer) As List(Of TimeSeriesVariable)

        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        Dim dataset = GetLeveeBreachingDataset(fid).Replace("Base Output", "DSS Hydrograph Output")
        Return Me.ReadVariableUnitDataset(Geometry.Results.SourceFilename, dataset)
    End Function

    Public Function ReadBreachingVariables_DSSHydrograph(fid As Integer) As List(Of TimeSeriesVariable)

        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        Dim dataset = GetBreachingVariablesDataset(fid).Replace("Base Output", "DSS Hydrograph Output")
        Return Me.ReadVariableUnitDataset(Geometry.Results.SourceFilename, dataset)
    End Function

    Public Function ReadWeirVariables_DSSHydrograph(fid As Integer) As List(Of TimeSeriesVariable)

        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        Dim dataset = GetWeirVariablesDataset(fid).Replace("Base Output", "DSS Hydrograph Output")
        Return Me.ReadVariableUnitDataset(Geometry.Results.SourceFilename, dataset)
    End Function

    ''' <summary>
    ''' DSS profile block of the structure variables; the same type limits as ReadResultVariables
    ''' apply.
    ''' </summary>
    Public Function ReadResultVariables_DSSProfile(fid As Integer) As List(Of TimeSeriesVariable)

        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        Dim dataset = GetStructureVariablesDataset(fid).Replace("Base Output", "DSS Profile Output")

        Return Me.ReadVariableUnitDataset(Geometry.Results.SourceFilename, dataset)
    End Function

    Public Function ReadBreachingVariables_DSSProfile(fid As Integer) As List(Of TimeSeriesVariable)

        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        Dim dataset = GetBreachingVariablesDataset(fid).Replace("Base Output", "DSS Profile Output")
        Return Me.ReadVariableUnitDataset(Geometry.Results.SourceFilename, dataset)
    End Function

    Public Function ReadWeirVariables_DSSProfile(fid As Integer) As List(Of TimeSeriesVariable)

        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        Dim dataset = GetWeirVariablesDataset(fid).Replace("Base Output", "DSS Profile Output")
        Return Me.ReadVariableUnitDataset(Geometry.Results.SourceFilename, dataset)
    End Function

    ''' <summary>
    ''' culvGroupFid indexes Geometry.CulvertGroups, whose feature name becomes the last segment of
    ''' the path.
    ''' </summary>
    Public Function ReadCulvertGroups_DSSHydrograph(fid As Integer, culvGroupFid As Integer) As List(Of TimeSeriesVariable)

        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        Dim dataset = GetCulvertGroupDataset(fid, culvGroupFid).Replace("Base Output", "DSS Hydrograph Output")
        Return Me.ReadVariableUnitDataset(Geometry.Results.SourceFilename, dataset)
    End Function

    Public Function ReadCulvertGroups_DSSProfile(fid As Integer, culvGroupFid As Integer) As List(Of TimeSeriesVariable)

        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        Dim dataset = GetCulvertGroupDataset(fid, culvGroupFid).Replace("Base Output", "DSS Profile Output")
        Return Me.ReadVariableUnitDataset(Geometry.Results.SourceFilename, dataset)
    End Function

    ''' <summary>
    ''' gateGroupFid indexes Geometry.GateGroups in the same way.
    ''' </summary>
    Public Function ReadGateGroups_DSSHydrograph(fid As Integer, gateGroupFid As Integer) As List(Of TimeSeriesVariable)

        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        Dim dataset = GetGateGroupDataset(fid, gateGroupFid).Replace("Base Output", "DSS Hydrograph Output")
        Return Me.ReadVariableUnitDataset(Geometry.Results.SourceFilename, dataset)
    End Function

    Public Function ReadGateGroups_DSSProfile(fid As Integer, gateGroupFid As Integer) As List(Of TimeSeriesVariable)

        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        Dim dataset = GetGateGroupDataset(fid, gateGroupFid).Replace("Base Output", "DSS Profile Output")
        Return Me.ReadVariableUnitDataset(Geometry.Results.SourceFilename, dataset)
    End Function

    ''' <summary>
    ''' Chooses the variables path by type and switches it to the DSS hydrograph block: "Bridge" to
    ''' bridge variables, "Culvert" to culvert variables, "Multiple Opening" to its own path, and
    ''' anything else to GetStructureVariablesDataset, which may throw.
    ''' </summary>
    Public Function GetResultVariablesDataset(fid As Integer) As String

        Select Case GetStructureType(fid)
            Case "Bridge"
                Return GetBridgeVariablesDataset(fid).Replace("Base Output", "DSS Hydrograph Output")
            Case "Culvert"
                Return GetCulvertVariablesDataset(fid).Replace("Base Output", "DSS Hydrograph Output")
            Case "Multiple Opening"
                Return GetMultipleOpeningVariablesDataset(fid).Replace("Base Output", "DSS Hydrograph Output")
            Case Else
                Return GetStructureVariablesDataset(fid).Replace("Base Output", "DSS Hydrograph Output")
        End Select
    End Function

    ''' <summary>
    ''' Connections use the SA/2D connection path; among other features only "Inline" gets the
    ''' inline path, and every other type, bridges included, gets the lateral path.
    ''' </summary>
    Public Function GetLeveeBreachingDataset(fid As Integer) As String
        If Me.IsConnection(fid) Then
            If Me.IsConnectionInternal(fid) Then
                Return ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.LeveeBreaching(Me.GetUSSA2DName(fid), Me.GetFeatureName(fid))
            Else
                Return ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.LeveeBreaching(Me.GetFeatureName(fid))
            End If
        Else
            Select Case GetStructureType(fid)
                Case "Inline"
                    Return ResultsDatasets.Unsteady.TimeSeriesOutput.InlineStructures.LeveeBreaching(Me.GetFeatureName(fid))
                Case Else
                    Return ResultsDatasets.Unsteady.TimeSeriesOutput.LateralStructures.LeveeBreaching(Me.GetFeatureName(fid))
            End Select
        End If
    End Function

    ''' <summary>
    ''' Unlike the levee and breaching paths, this one throws for any non-connection type other than
    ''' "Inline" and "Lateral".
    ''' </summary>
    Public Function GetStructureVariablesDataset(fid As Integer) As String
        If Me.IsConnection(fid) Then
            If Me.IsConnectionInternal(fid) Then
                Return ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.StructureVariables(Me.GetUSSA2DName(fid), Me.GetFeatureName(fid))
            Else
                Return ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.StructureVariables(Me.GetFeatureName(fid))
            End If
        Else
            Select Case GetStructureType(fid)
                Case "Inline"
                    Return ResultsDatasets.Unsteady.TimeSeriesOutput.InlineStructures.StructureVariables(Me.GetFeatureName(fid))
                Case "Lateral"
                    Return ResultsDatasets.Unsteady.TimeSeriesOutput.LateralStructures.StructureVariables(Me.GetFeatureName(fid))
                Case Else
                    Throw New NotImplementedException("GetStructureVariablesDataset Not Implemented for " & GetStructureType(fid))
            End Select
        End If
    End Function

    ''' <summary>
    ''' These three builders return a path only for their own type and throw NotImplementedException
    ''' otherwise, so callers select them by type first, as GetResultVariablesDataset does.
    ''' </summary>
    Public Function GetBridgeVariablesDataset(fid As Integer) As String
        Select Case GetStructureType(fid)
            Case "Bridge"
                Return ResultsDatasets.Unsteady.TimeSeriesOutput.Bridges.BridgeVariables(Me.GetFeatureName(fid))
            Case Else
                Throw New NotImplementedException("GetBridgeVariablesDataset Not Implemented for " & GetStructureType(fid))
        End Select
    End Function

    Public Function GetCulvertVariablesDataset(fid As Integer) As String
        Select Case GetStructureType(fid)
            Case "Culvert"
                Return ResultsDatasets.Unsteady.TimeSeriesOutput.Culverts.CulvertVariables(Me.GetFeatureName(fid))
            Case Else
                Throw New NotImplementedException("GetCulvertVariablesDataset Not Implemented for " & GetStructureType(fid))
        End Select
    End Function

    Public Function GetMultipleOpeningVariablesDataset(fid As Integer) As String
        Select Case GetStructureType(fid)
            Case "Multiple Opening"
                Return ResultsDatasets.Unsteady.TimeSeriesOutput.MultipleOpenings.MultipleOpeningsVariables(Me.GetFeatureName(fid))
            Case Else
                Throw New NotImplementedException("GetMultipleOpeningVariablesDataset Not Implemented for " & GetStructureType(fid))
        End Select
    End Function

    ''' <summary>
    ''' Same connection, inline and lateral split as GetLeveeBreachingDataset.
    ''' </summary>
    Public Function GetBreachingVariablesDataset(fid As Integer) As String
        If Me.IsConnection(fid) Then
            If Me.IsConnectionInternal(fid) Then
                Return ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.BreachingVariables(Me.GetUSSA2DName(fid), Me.GetFeatureName(fid))
            Else
                Return ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.BreachingVariables(Me.GetFeatureName(fid))
            End If
        Else

            Select Case GetStructureType(fid)
                Case "Inline"

                    Return ResultsDatasets.Unsteady.TimeSeriesOutput.InlineStructures.BreachingVariables(Me.GetFeatureName(fid))
                Case Else
                    Return ResultsDatasets.Unsteady.TimeSeriesOutput.LateralStructures.BreachingVariables(Me.GetFeatureName(fid))
            End Select
        End If
    End Function

    ''' <summary>
    ''' Internal connections add the US SA/2D name; other features split into inline and lateral as
    ''' for breaching.
    ''' </summary>
    Public Function GetCulvertGroupDataset(fid As Integer, culvGroupFid As Integer) As String
        If Me.IsConnection(fid) Then
            If Me.IsConnectionInternal(fid) Then
                Return ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.CulvertGroup(Me.GetUSSA2DName(fid), Me.GetFeatureName(fid), Geometry.CulvertGroups.GetFeatureName(culvGroupFid))
            Else
                Return ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.CulvertGroup(Me.GetFeatureName(fid), Geometry.CulvertGroups.GetFeatureName(culvGroupFid))
            End If
        Else
            Select Case GetStructureType(fid)
                Case "Inline"
                    Return ResultsDatasets.Unsteady.TimeSeriesOutput.InlineStructures.CulvertGroup(Me.GetFeatureName(fid), Geometry.CulvertGroups.GetFeatureName(culvGroupFid))
                Case Else
                    Return ResultsDatasets.Unsteady.TimeSeriesOutput.LateralStructures.CulvertGroup(Me.GetFeatureName(fid), Geometry.CulvertGroups.GetFeatureName(culvGroupFid))
            End Select
        End If
    End Function

    Public Function GetGateGroupDataset(fid As Integer, gateGroupFid As Integer) As String
        If Me.IsConnection(fid) Then
            If Me.IsConnectionInternal(fid) Then
                Return ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.GateGroup(Me.GetUSSA2DName(fid), Me.GetFeatureName(fid), Geometry.GateGroups.GetFeatureName(gateGroupFid))
            Else
                Return ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.GateGroup(Me.GetFeatureName(fid), Geometry.GateGroups.GetFeatureName(gateGroupFid))
            End If
        Else
            Select Case GetStructureType(fid)
                Case "Inline"
                    Return ResultsDatasets.Unsteady.TimeSeriesOutput.InlineStructures.GateGroup(Me.GetFeatureName(fid), Geometry.GateGroups.GetFeatureName(gateGroupFid))
                Case Else
                    Return ResultsDatasets.Unsteady.TimeSeriesOutput.LateralStructures.GateGroup(Me.GetFeatureName(fid), Geometry.GateGroups.GetFeatureName(gateGroupFid))
            End Select
        End If
    End Function

    ''' <summary>
    ''' Non-connections always get the lateral weir path, including inline structures.
    ''' </summary>
    Public Function GetWeirVariablesDataset(fid As Integer) As String
        If Me.IsConnection(fid) Then
            If Me.IsConnectionInternal(fid) Then

                Return ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.WeirVariables(Me.GetUSSA2DName(fid), Me.GetFeatureName(fid))
            Else
                Return ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.WeirVariables(Me.GetFeatureName(fid))
            End If
        Else
            Return ResultsDatasets.Unsteady.TimeSeriesOutput.LateralStructures.WeirVariables(Me.GetFeatureName(fid))
        End If
    End Function

    ''' <summary>
    ''' Group paths cover connections, "Inline", "Lateral" and "Bridge"; any other type throws.
    ''' </summary>
    Public Function GetResultGroupName(fid As Integer) As String

        If Me.IsConnection(fid) Then
            If Me.IsConnectionInternal(fid) Then
                Return ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.GroupName(Me.GetUSSA2DName(fid), Me.GetFeatureName(fid))
            Else
                Return ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.GroupName(Me.GetFeatureName(fid))
            End If
        Else
            Select Case GetStructureType(fid)
                Case "Inline"
                    Return ResultsDatasets.Unsteady.TimeSeriesOutput.InlineStructures.GroupName(Me.GetFeatureName(fid))
                Case "Lateral"
                    Return ResultsDatasets.Unsteady.TimeSeriesOutput.LateralStructures.GroupName(Me.GetFeatureName(fid))
                Case "Bridge"
                    Return ResultsDatasets.Unsteady.TimeSeriesOutput.Bridges.GroupName(Me.GetFeatureName(fid))
                Case Else
                    Throw New NotImplementedException("GetResultGroupName Not Implemented for " & GetStructureType(fid))
            End Select
        End If
    End Function


    ''' <summary>
    ''' Centerline profile through its IProfileInfo; Nothing when the cell is DBNull or holds
    ''' another type.
    ''' </summary>
    Public Function GetProfile(fid As Integer) As Profile Implements IHasProfileProperties.GetProfile
        Dim pi = GetProfileProperties(fid)
        If pi Is Nothing Then
            Return Nothing
        End If
        Return pi.GetProfile
    End Function
    ''' <summary>
    ''' Replaces any terrain-tracking info with a fixed in-memory profile, but leaves the Track
    ''' Terrain flag as it was.
    ''' </summary>
    Public Sub SetProfile(fid As Integer, pf As Profile) Implements IHasProfileProperties.SetProfile
        Dim pi As New InMemoryProfileInfo(pf)
        SetProfileProperties(fid, pi)
    End Sub
    ''' <summary>
    ''' The xsid parameters of these accessors are feature ids of this layer.
    ''' </summary>
    Public Function GetProfileProperties(xsid As Integer) As IProfileInfo Implements IHasProfileProperties.GetProfileProperties
        Return TryCast(FeatureRow(xsid)("Centerline Profile"), IProfileInfo)
    End Function
    Public Sub SetProfileProperties(xsid As Integer, pfInfo As IProfileInfo) Implements IHasProfileProperties.SetProfileProperties
        FeatureRow(xsid)("Centerline Profile") = pfInfo
    End Sub

    ''' <summary>
    ''' The accessor sets below repeat the GetProfile/SetProfile pattern for the other profile
    ''' columns, and each column name must match LoadDefaultAttributeColumns and the Cols constants.
    ''' </summary>
    Public Function GetBridgeUpstreamProfile(fid As Integer) As Profile
        Dim pi = GetBridgeUpstreamProfileProperties(fid)
        If pi Is Nothing Then
            Return Nothing
        End If
        Return pi.GetProfile
    End Function
    Public Sub SetBridgeUpstreamProfile(fid As Integer, pf As Profile)
        Dim pi As New InMemoryProfileInfo(pf)
        SetBridgeUpstreamProfileProperties(fid, pi)
    End Sub
    Public Function GetBridgeUpstreamProfileProperties(xsid As Integer) As IProfileInfo
        Return TryCast(FeatureRow(xsid)("Upstream BR Profile"), IProfileInfo)
    End Function
    Public Sub SetBridgeUpstreamProfileProperties(xsid As Integer, pfInfo As IProfileInfo)
        FeatureRow(xsid)("Upstream BR Profile") = pfInfo
    End Sub


    Public Function GetBridgeDownstreamProfile(fid As Integer) As Profile
        Dim pi = GetBridgeDownstreamProfileProperties(fid)
        If pi Is Nothing Then
            Return Nothing
        End If
        Return pi.GetProfile
    End Function
    Public Sub SetBridgeDownstreamProfile(fid As Integer, pf As Profile)
        Dim pi As New InMemoryProfileInfo(pf)
        SetBridgeDownstreamProfileProperties(fid, pi)
    End Sub
    Public Function GetBridgeDownstreamProfileProperties(xsid As Integer) As IProfileInfo
        Return TryCast(FeatureRow(xsid)("Downstream BR Profile"), IProfileInfo)
    End Function
    Public Sub SetBridgeDownstreamProfileProperties(xsid As Integer, pfInfo As IProfileInfo)
        FeatureRow(xsid)("Downstream BR Profile") = pfInfo
    End Sub


    ''' <summary>
    ''' Mannings values are stored as profiles and saved in the Mannings Data array rather than
    ''' Profile Data.
    ''' </summary>
    Public Function GetBridgeUpstreamMannings(fid As Integer) As Profile
        Dim pi = GetBridgeUpstreamManningsProfileProperties(fid)
        If pi Is Nothing Then
            Return Nothing
        End If
        Return pi.GetProfile
    End Function
    Public Sub SetBridgeUpstreamMannings(fid As Integer, pf As Profile)
        Dim pi As New InMemoryProfileInfo(pf)
        SetBridgeUpstreamManningsProfileProperties(fid, pi)
    End Sub
    Public Function GetBridgeUpstreamManningsProfileProperties(xsid As Integer) As IProfileInfo
        Return TryCast(FeatureRow(xsid)("Upstream BR Mannings"), IProfileInfo)
    End Function
    Public Sub SetBridgeUpstreamManningsProfileProperties(xsid As Integer, pfInfo As IProfileInfo)
        FeatureRow(xsid)("Upstream BR Mannings") = pfInfo
    End Sub


    Public Function GetBridgeDownstreamMannings(fid As Integer) As Profile
        Dim pi = GetBridgeDownstreamManningsProfileProperties(fid)
        If pi Is Nothing Then
            Return Nothing
        End If
        Return pi.GetProfile
    End Function
    Public Sub SetBridgeDownstreamMannings(fid As Integer, pf As Profile)
        Dim pi As New InMemoryProfileInfo(pf)
        SetBridgeDownstreamManningsProfileProperties(fid, pi)
    End Sub
    Public Function GetBridgeDownstreamManningsProfileProperties(xsid As Integer) As IProfileInfo
        Return TryCast(FeatureRow(xsid)("Downstream BR Mannings"), IProfileInfo)
    End Function
    Public Sub SetBridgeDownstreamManningsProfileProperties(xsid As Integer, pfInfo As IProfileInfo)
        FeatureRow(xsid)("Downstream BR Mannings") = pfInfo
    End Sub

    ''' <summary>
    ''' For bridges, SetProfileTrackTerrain puts the same terrain query object in both weir profile
    ''' columns.
    ''' </summary>
    Public Function GetBridgeUpstreamWeirProfile(fid As Integer) As Profile
        Dim pi = GetBridgeUpstreamWeirProfileProperties(fid)
        If pi Is Nothing Then
            Return Nothing
        End If
        Return pi.GetProfile
    End Function
    Public Sub SetBridgeUpstreamWeirProfile(fid As Integer, pf As Profile)
        Dim pi As New InMemoryProfileInfo(pf)
        SetBridgeUpstreamWeirProfileProperties(fid, pi)
    End Sub
    Public Function GetBridgeUpstreamWeirProfileProperties(xsid As Integer) As IProfileInfo
        Return TryCast(FeatureRow(xsid)("Upstream BR Weir Profile"), IProfileInfo)
    End Function
    Public Sub SetBridgeUpstreamWeirProfileProperties(xsid As Integer, pfInfo As IProfileInfo)
        FeatureRow(xsid)("Upstream BR Weir Profile") = pfInfo
    End Sub

    Public Function GetBridgeDownstreamWeirProfile(fid As Integer) As Profile
        Dim pi = GetBridgeDownstreamWeirProfileProperties(fid)
        If pi Is Nothing Then
            Return Nothing
        End If
        Return pi.GetProfile
    End Function
    Public Sub SetBridgeDownstreamWeirProfile(fid As Integer, pf As Profile)
        Dim pi As New InMemoryProfileInfo(pf)
        SetBridgeDownstreamWeirProfileProperties(fid, pi)
    End Sub
    Public Function GetBridgeDownstreamWeirProfileProperties(xsid As Integer) As IProfileInfo
        Return TryCast(FeatureRow(xsid)("Downstream BR Weir Profile"), IProfileInfo)
    End Function
    Public Sub SetBridgeDownstreamWeirProfileProperties(xsid As Integer, pfInfo As IProfileInfo)
        FeatureRow(xsid)("Downstream BR Weir Profile") = pfInfo
    End Sub

    Public Function GetBridgeUpstreamLidProfile(fid As Integer) As Profile
        Dim pi = GetBridgeUpstreamLidProfileProperties(fid)
        If pi Is Nothing Then
            Return Nothing
        End If
        Return pi.GetProfile
    End Function
    Public Sub SetBridgeUpstreamLidProfile(fid As Integer, pf As Profile)
        Dim pi As New InMemoryProfileInfo(pf)
        SetBridgeUpstreamLidProfileProperties(fid, pi)
    End Sub
    Public Function GetBridgeUpstreamLidProfileProperties(xsid As Integer) As IProfileInfo
        Return TryCast(FeatureRow(xsid)("Upstream BR Lid Profile"), IProfileInfo)
    End Function
    Public Sub SetBridgeUpstreamLidProfileProperties(xsid As Integer, pfInfo As IProfileInfo)
        FeatureRow(xsid)("Upstream BR Lid Profile") = pfInfo
    End Sub

    Public Function GetBridgeDownstreamLidProfile(fid As Integer) As Profile
        Dim pi = GetBridgeDownstreamLidProfileProperties(fid)
        If pi Is Nothing Then
            Return Nothing
        End If
        Return pi.GetProfile
    End Function
    Public Sub SetBridgeDownstreamLidProfile(fid As Integer, pf As Profile)
        Dim pi As New InMemoryProfileInfo(pf)
        SetBridgeDownstreamLidProfileProperties(fid, pi)
    End Sub
    Public Function GetBridgeDownstreamLidProfileProperties(xsid As Integer) As IProfileInfo
        Return TryCast(FeatureRow(xsid)("Downstream BR Lid Profile"), IProfileInfo)
    End Function
    Public Sub SetBridgeDownstreamLidProfileProperties(xsid As Integer, pfInfo As IProfileInfo)
        FeatureRow(xsid)("Downstream BR Lid Profile") = pfInfo
    End Sub

    ''' <summary>
    ''' Cross-section profiles upstream and downstream of the structure, saved under the "US XS
    ''' Profile" and "DS XS Profile" prefixes.
    ''' </summary>
    Public Function GetCrossSectionUpstreamProfile(fid As Integer) As Profile
        Dim pi = GetCrossSectionUpstreamProfileProperties(fid)
        If pi Is Nothing Then
            Return Nothing
        End If
        Return pi.GetProfile
    End Function
    Public Sub SetCrossSectionUpstreamProfile(fid As Integer, pf As Profile)
        Dim pi As New InMemoryProfileInfo(pf)
        SetCrossSectionUpstreamProfileProperties(fid, pi)
    End Sub
    Public Function GetCrossSectionUpstreamProfileProperties(xsid As Integer) As IProfileInfo
        Return TryCast(FeatureRow(xsid)("Upstream XS Profile"), IProfileInfo)
    End Function
    Public Sub SetCrossSectionUpstreamProfileProperties(xsid As Integer, pfInfo As IProfileInfo)
        FeatureRow(xsid)("Upstream XS Profile") = pfInfo
    End Sub

    Public Function GetCrossSectionDownstreamProfile(fid As Integer) As Profile
        Dim pi = GetCrossSectionDownstreamProfileProperties(fid)
        If pi Is Nothing Then
            Return Nothing
        End If
        Return pi.GetProfile
    End Function
    Public Sub SetCrossSectionDownstreamProfile(fid As Integer, pf As Profile)
        Dim pi As New InMemoryProfileInfo(pf)
        SetCrossSectionDownstreamProfileProperties(fid, pi)
    End Sub
    Public Function GetCrossSectionDownstreamProfileProperties(xsid As Integer) As IProfileInfo
        Return TryCast(FeatureRow(xsid)("Downstream XS Profile"), IProfileInfo)
    End Function
    Public Sub SetCrossSectionDownstreamProfileProperties(xsid As Integer, pfInfo As IProfileInfo)
        FeatureRow(xsid)("Downstream XS Profile") = pfInfo
    End Sub

    Public Function GetCrossSectionUpstreamMannings(fid As Integer) As Profile
        Dim pi = GetCrossSectionUpstreamManningsProfileProperties(fid)
        If pi Is Nothing Then
            Return Nothing
        End If
        Return pi.GetProfile
    End Function
    Public Sub SetCrossSectionUpstreamMannings(fid As Integer, pf As Profile)
        Dim pi As New InMemoryProfileInfo(pf)
        SetCrossSectionUpstreamManningsProfileProperties(fid, pi)
    End Sub
    Public Function GetCrossSectionUpstreamManningsProfileProperties(xsid As Integer) As IProfileInfo
        Return TryCast(FeatureRow(xsid)("Upstream XS Mannings"), IProfileInfo)
    End Function
    Public Sub SetCrossSectionUpstreamManningsProfileProperties(xsid As Integer, pfInfo As IProfileInfo)
        FeatureRow(xsid)("Upstream XS Mannings") = pfInfo
    End Sub


    Public Function GetCrossSectionDownstreamMannings(fid As Integer) As Profile
        Dim pi = GetCrossSectionDownstreamManningsProfileProperties(fid)
        If pi Is Nothing Then
            Return Nothing
        End If
        Return pi.GetProfile
    End Function
    Public Sub SetCrossSectionDownstreamMannings(fid As Integer, pf As Profile)
        Dim pi As New InMemoryProfileInfo(pf)
        SetCrossSectionDownstreamManningsProfileProperties(fid, pi)
    End Sub
    Public Function GetCrossSectionDownstreamManningsProfileProperties(xsid As Integer) As IProfileInfo
        Return TryCast(FeatureRow(xsid)("Downstream XS Mannings"), IProfileInfo)
    End Function
    Public Sub SetCrossSectionDownstreamManningsProfileProperties(xsid As Integer, pfInfo As IProfileInfo)
        FeatureRow(xsid)("Downstream XS Mannings") = pfInfo
    End Sub

    ''' <summary>
    ''' Saved alone in the Rating Curve Data array under the "RC" prefix.
    ''' </summary>
    Public Function GetRatingCurve(fid As Integer) As Profile
        Dim pi = GetRatingCurveProfileProperties(fid)
        If pi Is Nothing Then
            Return Nothing
        End If
        Return pi.GetProfile
    End Function
    Public Sub SetRatingCurve(fid As Integer, pf As Profile)
        Dim pi As New InMemoryProfileInfo(pf)
        SetRatingCurveProfileProperties(fid, pi)
    End Sub
    Public Function GetRatingCurveProfileProperties(fid As Integer) As IProfileInfo
        Return TryCast(FeatureRow(fid)("Rating Curve"), IProfileInfo)
    End Function
    Public Sub SetRatingCurveProfileProperties(fid As Integer, pfInfo As IProfileInfo)
        FeatureRow(fid)("Rating Curve") = pfInfo
    End Sub

    ''' <summary>
    ''' Returns a value only when the cell holds a raw Profile; an IProfileInfo in the cell fails
    ''' TryCast and gives Nothing.
    ''' </summary>
    Private Function TryGetProfile(fid As Integer, colName As String) As Profile
        Dim val = FeatureRow(fid)(colName)
        If val Is Nothing OrElse Information.IsDBNull(val) Then
            Return Nothing
        End If
        Return TryCast(val, Profile)
    End Function


    Public Function GetAutoUpdate(xsid As Integer) As Boolean
        Return FeatureTable.GetBoolean(xsid, "Auto Update")
    End Function


    ''' <summary>
    ''' The two flag setters are private; the HDF loader and SetProfileTrackTerrain set them.
    ''' </summary>
    Private Sub SetAutoUpdate(xsid As Integer, value As Boolean)
        FeatureRow(xsid)("Auto Update") = value
    End Sub


    Private Function GetTrackTerrain(xsid As Integer) As Boolean
        Return FeatureTable.GetBoolean(xsid, "Track Terrain")
    End Function


    Private Sub SetTrackTerrain(xsid As Integer, value As Boolean)
        FeatureRow(xsid)("Track Terrain") = value
    End Sub


    ''' <summary>
    ''' Switches every feature to terrain-queried profiles, replacing the profiles loaded from file.
    ''' </summary>
    Public Sub SetAllProfilesTrackTerrain()
        For xsid As Integer = 0 To FeatureCount - 1
            SetProfileTrackTerrain(xsid)
        Next
    End Sub

    ''' <summary>
    ''' Sets the fid's profile to query values from the terrain.
    ''' </summary>
    ''' <param name="fids"></param>
    ''' <remarks></remarks>
    Public Sub SetProfileTrackTerrain(fids As IList(Of Integer))
        ' Applies the single-feature form to each fid in turn.
        For Each fid In fids
            SetProfileTrackTerrain(fid)
        Next

    End Sub

    ''' <summary>
    ''' Sets the fid's profile to query values from the terrain.
    ''' </summary>
    ''' <param name="fid"></param>
    ''' <remarks></remarks>
    Public Sub SetProfileTrackTerrain(fid As Integer)
        ' Builds a profile queried from the terrain along the feature's polyline, limited to
        ' SharedData.MaxNumberOfPointsOnXS points and rounded to the shared horizontal and
        ' vertical decimal places.
        Dim pi As New TerrainQueryProfileInfo(GetPolyline(fid), Geometry)
        pi.AttachFilterer(SharedData.MaxNumberOfPointsOnXS)
        pi.AttachDecimalPlaces(SharedData.HorizontalDecimalPlaces, SharedData.VerticalDecimalPlaces)
        ' Bridges get the query in both weir profile columns, sharing one object, and keep their
        ' centerline profile; other types get it as the centerline profile.
        If GetStructureType(fid) = "Bridge" Then

            SetBridgeUpstreamWeirProfileProperties(fid, pi)
            SetBridgeDownstreamWeirProfileProperties(fid, pi)
        Else
            SetProfileProperties(fid, pi)
        End If
        SetTrackTerrain(fid, True)
    End Sub


    ''' <summary>
    ''' Empty string when unset, which IsConnection and GetFeatureName treat as no connection.
    ''' </summary>
    Public Function GetConnectionName(fID As Integer) As String
        Return FeatureTable.GetString(fID, "Connection Name", "")
    End Function
    Public Sub SetConnectionName(fID As Integer, connName As String)
        FeatureRow(fID)("Connection Name") = connName

    End Sub

    ''' <summary>
    ''' Reads the XMLTypeAttr column; the type strings compared throughout this class come from
    ''' here.
    ''' </summary>
    Public Function GetStructureType(fID As Integer) As String
        Return FeatureTable.GetString(fID, XMLTypeAttr, "")
    End Function
    Public Sub SetStructureType(fID As Integer, typeName As String)
        FeatureRow(fID)(XMLTypeAttr) = typeName
    End Sub
    Public Function GetLastEdited(fid As Integer) As String
        Return FeatureTable.GetString(fid, "Last Edited", "")
    End Function
    Public Sub SetLastEdited(fid As Integer, lastEdited As String)
        FeatureRow(fid)("Last Edited") = lastEdited
    End Sub

    ''' <summary>
    ''' Preferred over the base label by GetFeatureDisplayLabel when not empty.
    ''' </summary>
    Public Function GetNodeName(fid As Integer) As String
        Return FeatureTable.GetString(fid, "Node Name", "")
    End Function

    Public Sub SetNodeName(fid As Integer, name As String)
        FeatureRow(fid)("Node Name") = name
    End Sub

    ''' <summary>
    ''' Names the property table group read by ReadSubmergedTW; this class sets it only through
    ''' loading.
    ''' </summary>
    Public Function GetGroupName(fid As Integer) As String
        Return FeatureTable.GetString(fid, "Group Name", "")
    End Function
    Public Function GetDescription(fid As Integer) As String
        Return FeatureTable.GetString(fid, "Node Descriptions", "")
    End Function
    Public Sub SetDescription(fid As Integer, desc As String)
        FeatureRow(fid)("Node Descriptions") = desc
    End Sub

    ''' <summary>
    ''' Upstream and downstream getters return an empty string for an unset cell.
    ''' </summary>
    Public Function GetUSType(fid As Integer) As String
        Return FeatureTable.GetString(fid, "US Type", "")
    End Function
    Public Sub SetUSType(fID As Integer, typeName As String)
        FeatureRow(fID)("US Type") = typeName
    End Sub

    Public Function GetDSType(fid As Integer) As String
        Return FeatureTable.GetString(fid, "DS Type", "")
    End Function
    Public Sub SetDSType(fID As Integer, typeName As String)
        FeatureRow(fID)("DS Type") = typeName
    End Sub


    Public Function GetUSRiverName(fid As Integer) As String
        Return FeatureTable.GetString(fid, "US River", "")
    End Function
    Public Sub SetUSRiverName(fID As Integer, rivName As String)
        FeatureRow(fID)("US River") = rivName
    End Sub

    Public Function GetDSRiverName(fid As Integer) As String
        Return FeatureTable.GetString(fid, "DS River", "")
    End Function
    Public Sub SetDSRiverName(fID As Integer, rivName As String)
        FeatureRow(fID)("DS River") = rivName
    End Sub

    Public Function GetUSReachName(fid As Integer) As String
        Return FeatureTable.GetString(fid, "US Reach", "")
    End Function
    Public Sub SetUSReachName(fID As Integer, rchName As String)
        FeatureRow(fID)("US Reach") = rchName
    End Sub

    Public Function GetDSReachName(fid As Integer) As String
        Return FeatureTable.GetString(fid, "DS Reach", "")
    End Function
    Public Sub SetDSReachName(fID As Integer, rchName As String)
        FeatureRow(fID)("DS Reach") = rchName
    End Sub

    Public Function GetUSRiverStationName(fid As Integer) As String
        Return FeatureTable.GetString(fid, "US River Station", "")
    End Function
    Public Sub SetUSRiverStationName(fID As Integer, rsName As String)
        FeatureRow(fID)("US River Station") = rsName
    End Sub
    Public Function GetDSRiverStationName(fid As Integer) As String
        Return FeatureTable.GetString(fid, "DS River Station", "")
    End Function
    Public Sub SetDSRiverStationName(fID As Integer, rsName As String)
        FeatureRow(fID)("DS River Station") = rsName
    End Sub


    ''' <summary>
    ''' These SA/2D names build internal connection result paths and select meshes by name.
    ''' </summary>
    Public Function GetUSSA2DName(fid As Integer) As String
        Return FeatureTable.GetString(fid, "US SA/2D", "")
    End Function
    Public Sub SetUSSA2DName(fID As Integer, sa2DName As String)
        FeatureRow(fID)("US SA/2D") = sa2DName
    End Sub
    Public Function GetDSSA2DName(fid As Integer) As String
        Return FeatureTable.GetString(fid, "DS SA/2D", "")
    End Function
    Public Sub SetDSSA2DName(fID As Integer, sa2DName As String)
        FeatureRow(fID)("DS SA/2D") = sa2DName
    End Sub

    ''' <summary>
    ''' Mode is stored in the "Structure Type" column, distinct from GetStructureType.
    ''' </summary>
    Public Function GetMode(fid As Integer) As String
        Return FeatureTable.GetString(fid, "Structure Type", "")
    End Function
    Public Sub SetMode(fid As Integer, mode As String)
        FeatureRow(fid)("Structure Type") = mode
    End Sub

    ''' <summary>
    ''' Returns the first fid whose river, reach, station and connection all equal the arguments
    ''' exactly (case-sensitive); -1 when none does. River "Big", reach "Lower", station "1500" and
    ''' connection "" match a non-connection structure at that station.
    ''' </summary>
    Public Function GetStructureID(river As String, reach As String, rs As String, connection As String) As Integer

        For fid As Integer = 0 To FeatureCount - 1
            If Me.GetRiverName(fid) = river AndAlso
                    Me.GetReachName(fid) = reach AndAlso
                    Me.GetRiverStationName(fid) = rs AndAlso
                    GetConnectionName(fid) = connection Then

                Return fid
            End If
        Next

        Return -1

    End Function

    ''' <summary>
    ''' NaN when the cell is empty.
    ''' </summary>
    Public Function GetWidth(fid As Integer) As Single Implements IProvideWidth.GetWidth
        Return FeatureTable.GetSingle(fid, "Weir Width", Single.NaN)
    End Function

    Public Sub SetWeirWidth(fID As Integer, weirWidth As Single)
        FeatureRow(fID)("Weir Width") = weirWidth
    End Sub

    Public Function GetWeirUSSlope(fid As Integer) As Single
        Return FeatureTable.GetSingle(fid, "Weir US Slope", Single.NaN)
    End Function

    Public Sub SetWeirUSSlope(fID As Integer, slope As Single)
        FeatureRow(fID)("Weir US Slope") = slope
    End Sub
    Public Function GetWeirDSSlope(fid As Integer) As Single
        Return FeatureTable.GetSingle(fid, "Weir DS Slope", Single.NaN)
    End Function

    Public Sub SetWeirDSSlope(fID As Integer, slope As Single)
        FeatureRow(fID)("Weir DS Slope") = slope
    End Sub

    ''' <summary>
    ''' Reads the result variables on first use and stores them in the row. When the read returns
    ''' Nothing, Nothing is stored, so the next call reads again.
    ''' </summary>
    Public Function GetTimeSeriesVariables(fid As Integer) As List(Of TimeSeriesVariable)

        Dim tsvObj = FeatureRow(fid)("Time Series Variables")

        If IsDBNull(tsvObj) OrElse tsvObj Is Nothing Then
            'Load the time series variables
            Dim tsv = ReadResultVariables(fid)
            SetTimeSeriesVariables(fid, tsv)
            Return tsv
        Else
            Return TryCast(tsvObj, List(Of TimeSeriesVariable))
        End If
    End Function

    Public Sub SetTimeSeriesVariables(fid As Integer, vars As List(Of TimeSeriesVariable))
        FeatureRow(fid)("Time Series Variables") = vars
    End Sub


    ''' <summary>
    ''' Built from river, reach, station and connection, with an empty fifth value.
    ''' </summary>
    Public Function GetStructureIdentifier(fid As Integer) As StructureIdentifier Implements IStructureLayer.GetStructureIdentifier
        Return New StructureIdentifier(Me.GetRiverName(fid), Me.GetReachName(fid), Me.GetRiverStationName(fid), Me.GetConnectionName(fid), "")
    End Function

    ''' <summary>
    ''' First fid whose identifier Matches the argument; -1 when none does.
    ''' </summary>
    Public Function FindStructure(s As StructureIdentifier) As Integer
        For fid As Integer = 0 To FeatureCount - 1
            If Me.GetStructureIdentifier(fid).Matches(s) Then
                Return fid
            End If
        Next

        Return -1
    End Function


    ''' <summary>
    ''' Obtains the Mesh to which the US end of the structure connects. Returns nothing if no connection
    ''' </summary>
    ''' <param name="fid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetStructureUSMesh(fid As Integer) As MeshFV2D
        ' Only a "US Type" of exactly "2D" after trimming selects a mesh, so " 2D " does and "2d"
        ' does not.
        Dim usTypeName = Me.GetUSType(fid)
        If String.IsNullOrEmpty(usTypeName) Then
            Return Nothing
        End If
        If Not usTypeName.Trim = "2D" Then
            Return Nothing
        End If

        Dim fname = Me.GetUSSA2DName(fid)
        ' The null-conditional covers a layer built without a geometry.
        Dim d2 = Geometry?.D2FlowArea
        If d2 Is Nothing Then
            Return Nothing
        End If

        ' A 2D area name not found gives a negative id and Nothing.
        Dim fafid = d2.GetFeatureByName(fname)
        If fafid < 0 Then
            Return Nothing
        End If

        Return d2.Mesh(fafid)
    End Function


    ''' <summary>
    ''' Obtains the Mesh to which the DS end of the structure connects. Returns nothing if no connection
    ''' </summary>
    ''' <param name="fid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetStructureDSMesh(fid As Integer) As MeshFV2D
        ' Downstream mirror of GetStructureUSMesh, using "DS Type" and "DS SA/2D".
        Dim dsTypeName = Me.GetDSType(fid)
        If String.IsNullOrEmpty(dsTypeName) Then
            Return Nothing
        End If
        If Not dsTypeName.Trim = "2D" Then
            Return Nothing
        End If

        Dim fname = Me.GetDSSA2DName(fid)
        Dim d2 = Geometry?.D2FlowArea
        If d2 Is Nothing Then
            Return Nothing
        End If

        Dim fafid = d2.GetFeatureByName(fname)
        If fafid < 0 Then
            Return Nothing
        End If

        Return d2.Mesh(fafid)
    End Function

    ''' <summary>
    ''' NaN when the cell is empty.
    ''' </summary>
    Public Function GetUSWeirDistance(fid As Integer) As Single
        Return FeatureTable.GetSingle(fid, "Upstream Distance", Single.NaN)
    End Function

    Public Sub SetUSWeirDistance(fid As Integer, dist As Single)
        FeatureRow(fid)("Upstream Distance") = dist
    End Sub

    ''' <summary>
    ''' DBNull from a feature with no stored list becomes Nothing; the setter is private, so the HDF
    ''' loader fills this column.
    ''' </summary>
    Public Function GetAbutments(fid As Integer) As List(Of Structures.AbutmentData)
        Dim obj = FeatureRow(fid)("Abutments")
        If IsDBNull(obj) Then
            Return Nothing
        End If
        Return TryCast(obj, List(Of Structures.AbutmentData))
    End Function
    Private Sub SetAbutments(fid As Integer, abutments As List(Of Structures.AbutmentData))
        FeatureRow(fid)("Abutments") = abutments
    End Sub

    ''' <summary>
    ''' Same DBNull-to-Nothing rule as GetAbutments.
    ''' </summary>
    Public Function GetPiers(fid As Integer) As List(Of Structures.PierData)
        Dim obj = FeatureRow(fid)("Piers")
        If IsDBNull(obj) Then
            Return Nothing
        End If
        Return TryCast(obj, List(Of Structures.PierData))
    End Function
    Private Sub SetPiers(fid As Integer, abutments As List(Of Structures.PierData))
        FeatureRow(fid)("Piers") = abutments
    End Sub
    ''' <summary>
    ''' Private, like its setter; used by HDFSaveFeatureTable to write the coefficients.
    ''' </summary>
    Private Function GetBridgeCoefs(fid As Integer) As List(Of Structures.BridgeCoefficientData)
        Dim obj = FeatureRow(fid)("Bridge Coefficients")
        If IsDBNull(obj) Then
            Return Nothing
        End If
        Return TryCast(obj, List(Of Structures.BridgeCoefficientData))
    End Function
    Private Sub SetBridgeCoefs(fid As Integer, data As List(Of Structures.BridgeCoefficientData))
        FeatureRow(fid)("Bridge Coefficients") = data
    End Sub

    ''' <summary>
    ''' Any non-empty connection name counts, whatever the XMLTypeAttr value.
    ''' </summary>
    Public Function IsConnection(fid As Integer) As Boolean
        Return Not String.IsNullOrEmpty(GetConnectionName(fid))
    End Function

    ''' <summary>
    ''' True only when both SA/2D names are set and equal ignoring case: "Area1" and "AREA1" give
    ''' True, "Area1" and "Area2" give False, and either name empty gives False.
    ''' </summary>
    Public Function IsConnectionInternal(fid As Integer) As Boolean
        Dim usSA = Me.GetUSSA2DName(fid)
        If String.IsNullOrEmpty(usSA) Then
            Return False
        End If

        Dim dsSA = Me.GetDSSA2DName(fid)
        If String.IsNullOrEmpty(dsSA) Then
            Return False
        End If

        Return String.Equals(usSA, dsSA, StringComparison.CurrentCultureIgnoreCase)
    End Function

    ''' <summary>
    ''' Hidden flag column read as a Boolean from the table.
    ''' </summary>
    Public Function GetIsDefaultCenterline(fid As Integer) As Boolean
        Return FeatureTable.GetBoolean(fid, "Default Centerline")
    End Function
    Public Sub SetIsDefaultCenterline(fid As Integer, value As Boolean)
        FeatureRow(fid)("Default Centerline") = value
    End Sub

    ''' <summary>
    ''' Column names as constants; each must equal the first name passed in
    ''' LoadDefaultAttributeColumns, and "Structure Type" here names the mode column.
    ''' </summary>
    Friend Class Cols
        Public Const [Type] As String = "Type"
        Public Const StructureType As String = "Structure Type"
        Public Const River As String = "River"
        Public Const Reach As String = "Reach"
        Public Const RiverStation As String = "River Station"
        Public Const ConnectionName As String = "Connection Name"
        Public Const GroupName As String = "Group Name"
        Public Const USType As String = "US Type"
        Public Const USRiver As String = "US River"
        Public Const USReach As String = "US Reach"
        Public Const USRiverStation As String = "US River Station"
        Public Const USSA2D As String = "US SA/2D"
        Public Const DSType As String = "DS Type"
        Public Const DSRiver As String = "DS River"
        Public Const DSReach As String = "DS Reach"
        Public Const DSRiverStation As String = "DS River Station"
        Public Const DSSA2D As String = "DS SA/2D"
        Public Const NodeName As String = "Node Name"
        Public Const NodeDescription As String = "Node Descriptions"
        Public Const LastEdited As String = "Last Edited"
        Public Const Culverts As String = "Culverts"
        Public Const FlapGates As String = "Flap Gates"
        Public Const Gates As String = "Gates"
        Public Const FrictionInMomentum As String = "Friction in Momentum"
        Public Const WeightInMomentum As String = "Weight in Momentum"
        Public Const UseCriticalWS As String = "Use Critical WS"
        Public Const PressCriteriaEG As String = "Press Criteria EG"
        Public Const IceOption As String = "Ice Option"
        Public Const WeirSkew As String = "Weir Skew"
        Public Const PierSkew As String = "Pier Skew"
        Public Const CenterlineProfile As String = "Centerline Profile"
        Public Const StationOffset As String = "Station Offset"
        Public Const RatingCurve As String = "Rating Curve"
        Public Const Use2DForOverflow As String = "Use 2D for Overflow"
        Public Const UseVelocityInto2D As String = "Use Velocity into 2D"
        Public Const PilotFlow As String = "Pilot Flow"
        Public Const UseOverrideHWConnectivity As String = "Use Override HW Connectivity"
        Public Const UseOverrideTWConnectivity As String = "Use Override TW Connectivity"
        Public Const UseWSCritia As String = "Use WS Critia"
        Public Const SNNID As String = "SNET Node Index"
        Public Const IsDefaultCenterline As String = "Default Centerline"
        Public Const TSVariables As String = "Time Series Variables"
        Public Const Abutments As String = "Abutments"
        Public Const Piers As String = "Piers"
        Public Const BridgeCoefficients As String = "Bridge Coefficients"

        ''' <summary>
        ''' The weir column names match the weir columns declared above, including "Upstream
        ''' Distance".
        ''' </summary>
        Public Class Weir
            Public Const Distance As String = "Upstream Distance"
            Public Const Width As String = "Weir Width"
            Public Const MaxSubmergence As String = "Weir Max Submergence"
            Public Const MinElev As String = "Weir Min Elevation"
            Public Const Coef As String = "Weir Coef"
            Public Const Shape As String = "Weir Shape"
            Public Const DesignEGHead As String = "Weir Design EG Head"
            Public Const DesignSpillHT As String = "Weir Design Spillway HT"
            Public Const UpstreamSlope As String = "Weir US Slope"
            Public Const DownstreamSlope As String = "Weir DS Slope"
        End Class

        ''' <summary>
        ''' HTAB column names, matching the HTAB Options group.
        ''' </summary>
        Public Class HTAB
            Public Const FFPoints As String = "HTAB FF Points"
            Public Const RCCount As String = "HTAB RC Count"
            Public Const RCPoints As String = "HTAB RC Points"
            Public Const HWMax As String = "HTAB HW Max"
            Public Const TWMax As String = "HTAB TW Max"
            Public Const MaxFlow As String = "HTAB Max Flow"
        End Class

        ''' <summary>
        ''' These names end with a period, as the column names do; the second names given in
        ''' LoadDefaultAttributeColumns do not.
        ''' </summary>
        Public Class LinearRouting
            Public Const PositiveCoef As String = "Linear Routing Positive Coef."
            Public Const NegativeCoef As String = "Linear Routing Negative Coef."
            Public Const Elevation As String = "Linear Routing Elev."
        End Class

        ''' <summary>
        ''' Lateral weir column names; "Span Multiple" is the column name and "LW Span Multiple" its
        ''' second name.
        ''' </summary>
        Public Class LateralWeir
            Public Const SpanMultiple As String = "Span Multiple"

            Public Class HeadWater
                Public Const Position As String = "LW HW Position"
                Public Const Distance As String = "LW HW Distance"
            End Class

            Public Class TailWater
                Public Const Position As String = "LW TW Position"
                Public Const Distance As String = "LW TW Distance"
            End Class
        End Class

        ''' <summary>
        ''' Hagers column names, declared in the group captioned "LS Weir Info".
        ''' </summary>
        Public Class Hagers
            Public Const WeirCoef As String = "Hagers Weir Coef"
            Public Const Height As String = "Hagers Height"
            Public Const Slope As String = "Hagers Slope"
            Public Const Angle As String = "Hagers Angle"
            Public Const Radius As String = "Hagers Radius"
        End Class

        ''' <summary>
        ''' Bridge column names, including the profile and Mannings columns that the HDF code saves
        ''' and reads.
        ''' </summary>
        Public Class BR
            Public Class US
                Public Const LeftBank As String = "BR US Left Bank"
                Public Const RightBank As String = "BR US Right Bank"
                Public Const Profile As String = "Upstream BR Profile"
                Public Const WeirProfile As String = "Upstream BR Weir Profile"
                Public Const LidProfile As String = "Upstream BR Lid Profile"
                Public Const Mann As String = "Upstream BR Mannings"
            End Class

            Public Class DS
                Public Const LeftBank As String = "BR DS Left Bank"
                Public Const RightBank As String = "BR DS Right Bank"
                Public Const Profile As String = "Downstream BR Profile"
                Public Const WeirProfile As String = "Downstream BR Weir Profile"
                Public Const LidProfile As String = "Downstream BR Lid Profile"
                Public Const Mann As String = "Downstream BR Mannings"
            End Class
        End Class

        ''' <summary>
        ''' Ineffective area columns of the bridge internal to a 2D flow area.
        ''' </summary>
        Public Class BR2D
            Public Class US
                Public Const LeftIneffSta As String = "US Left Ineff Sta"
                Public Const LeftIneffElev As String = "US Left Ineff Elev"
                Public Const RightIneffSta As String = "US Right Ineff Sta"
                Public Const RightIneffElev As String = "US Right Ineff Elev"
            End Class

            Public Class DS
                Public Const LeftIneffSta As String = "DS Left Ineff Sta"
                Public Const LeftIneffElev As String = "DS Left Ineff Elev"
                Public Const RightIneffSta As String = "DS Right Ineff Sta"
                Public Const RightIneffElev As String = "DS Right Ineff Elev"
            End Class
        End Class

        ''' <summary>
        ''' Cross-section bank and profile columns upstream and downstream of the structure.
        ''' </summary>
        Public Class XS
            Public Class US
                Public Const LeftBank As String = "XS US Left Bank"
                Public Const RightBank As String = "XS US Right Bank"
                Public Const Profile As String = "Upstream XS Profile"
                Public Const Mann As String = "Upstream XS Mannings"
            End Class

            Public Class DS
                Public Const LeftBank As String = "XS DS Left Bank"
                Public Const RightBank As String = "XS DS Right Bank"
                Public Const Profile As String = "Downstream XS Profile"
                Public Const Mann As String = "Downstream XS Mannings"
            End Class
        End Class
    End Class

    ''' <summary>
    ''' BreachingVariables.CenterlineBreach names the attribute read by the breach station methods,
    ''' and VariableUnit.BottomWidth the variable they search for.
    ''' </summary>
    Public Class AttributeNames
        Public Class BreachingVariables
            Public Const BreachAtTime As String = "Breach at Time (Days)"
            Public Const CenterlineBreach As String = "Centerline Breach"

            Public Class VariableUnit
                Public Const StageHW As String = "Stage HW"
                Public Const StageTW As String = "Stage TW"
                Public Const BottomWidth As String = "Bottom-Width"
                Public Const BottomElevation As String = "Bottom-Elevation"
                Public Const LeftSideSlope As String = "Left Side Slope"
                Public Const RightSideSlope As String = "Right Side Slope"
                Public Const BreachFlow As String = "Breach Flow"
                Public Const BreachVelocity As String = "Breach Velocity"
                Public Const BreachFlowArea As String = "Breach Flow Area"
                Public Const TopElevation As String = "Top-Elevation"
            End Class
        End Class
    End Class

    ''' <summary>
    ''' Numeric type codes; the code above compares type strings from the XMLTypeAttr column, not
    ''' values of this enum.
    ''' </summary>
    Public Enum StructureType
        None = 0
        Bridge = 1
        Inline = 2
        Lateral = 3
        Connection = 4
    End Enum
End Class
