' Holds one model geometry as a layer that owns many feature sublayers, such as rivers, cross
' sections, structures, 2D areas, pipes and land cover, and exposes each one through a read-only
' property. StreamOut and StreamIn write and rebuild a fixed subset of fourteen of these sublayers
' in binary form, in the same order, after the source filename and the result flag. LoadAll fills
' that same subset from the HDF source file, passing each sublayer through LoadOne, which empties
' its feature table and turns off change and reload notices while it reads. Every layer in that
' subset must already exist before StreamOut or LoadAll runs, because both call members on each
' one without a null check.
Imports Geospatial.Core
Imports Geospatial.GDALAssist
Imports Geospatial.IO
Imports Geospatial.VectorGeometry
Imports Geospatial.Features
Imports Geospatial.Terrain
Imports Geospatial.Meshing
Imports Geospatial.Rasters
Imports Geospatial.VectorGeometry.QuadTree
Imports Utility.Systems
Imports H5Assist
Imports System.ComponentModel
Imports System.IO

Partial Public Class RASGeometry
    Inherits Layer
    Implements IStreamableObject

    Public Const sRasVersionString = "GARNEMEX-RAS 5.1.0 Alpha 4 May 2020"
    Public Const sGeometryVersionString = "1.0.17 (13Jan2021)"

    Public Const sErrors = "Errors"
    Public Const sRiverGroup = "River Lines"
    Public Const sRiversLayerName = "Rivers"
    Public Const sBankLines = "Bank Lines"
    Public Const sJunction = "Junction"
    Public Const sJunctions = "Junctions"
    Public Const sFlowPaths = "Flow Paths"
    Public Const sRiverStationing = "River Station Markers"
    ''' <summary>
    ''' sXSGroup and sXSLayerName hold the same text but are separate constants, so changing one
    ''' leaves the other, and anything keyed on it, unchanged.
    ''' </summary>
    Public Const sXSGroup = "Cross Sections"
    Public Const sXSLayerName = "Cross Sections"
    ''' <summary>
    ''' Built at compile time by joining the geometry group constant, a slash and sXSGroup, which
    ''' gives an HDF path one level below that group.
    ''' </summary>
    Public Const HDFGroupCrossSections As String = sGeometry & "/" & sXSGroup
    Public Const sEdgeLine = "Edge Lines"
    Public Const sXSInterpolationSurface = "Interpolation Surface"

    Public Const sIneffectiveFlowArea = "Ineffective Flow Areas"
    Public Const sBlockedObstruction = "Blocked Obstructions"
    Public Const sManningsN = "Mannings n Values"
    Public Const sStorageAreas = "Storage Areas"
    Public Const s2DFlowArea = "2D Flow Areas"
    Public Const sSA2DFlowArea = "SA/2D Area"
    Public Const sMeshPerimeters = "Perimeters"
    Public Const sMeshPoints = "Computation Points"
    Public Const sBreakLines = "Breaklines"
    Public Const sMeshRegions = "Refinement Regions"
    Public Const sBCGroup = "Boundary Conditions"
    Public Const sBoundaryConditionLines = "Boundary Condition Lines"
    Public Const sInitialConditionPoints = "Initial Condition Points"
    Public Const sRLLayerName = "Reference Lines"
    Public Const sRPLayerName = "Reference Points"
    Public Const sPipeNodesLayerName = "Pipe Nodes"
    Public Const sPipeLinksLayerName = "Pipe Links"

    Public Const sLandCoverRegionHash = "Property Tables LC Hash"
    Public Const sPropertyTablesTime = "Property Tables Last Computed"
    Public Const sInfiltrationOverrideHash = "Infiltration Override Table Hash"

    Public Const sExtents = "Extents"

    'GARNEMEX-RAS Auto Update Geometry Parameters
    Public Const sUpdateGroup = "Geometry/AutoUpdateParameters"
    ''' <summary>
    ''' Names of the individual auto-update switches listed under the heading in sUpdateGroup;
    ''' callers use them as keys, so renaming one changes which stored value is matched.
    ''' </summary>
    Public Const sUpdateXSElevationsOverbanks = "XS Elevations - Overbanks"
    Public Const sUpdateXSElevationsChannel = "XS Elevations - Channel"
    Public Const sUpdateXSRiverStations = "XS River Stations"
    Public Const sUpdateXSBankStations = "XS Bank Stations"
    Public Const sUpdateXSReachLengths = "XS Reach Lengths"
    Public Const sUpdateXSIneffectiveAreas = "XS Ineffective Areas"
    Public Const sUpdateXSBlockedObstructions = "XS Blocked Obstructions"
    Public Const sUpdateXSManningsNValues = "XS Mannings n Values"
    Public Const sUpdateStructureRiverStations = "Structure River Stations"
    Public Const sUpdateStructureElevations = "Structure Elevations"
    Public Const sUpdateSAEV = "SA Elev-Vol Info"

    Public Const sNodeName = "Node Name"
    Public Const sNodeDescription = "Node Descriptions"
    Public Const sUSXSID = "USXSID"
    Public Const sDSXSID = "DSXSID"
    Public Const sTrackTerrain = "Track Terrain"
    Public Const sAutoUpdate = "Auto Update"
    ''' <summary>
    ''' The only private constant in this block, so code outside the class cannot use this name.
    ''' </summary>
    Private Const sSIUnits = "SI Units"

    Public Const sGeometryCompleteAttribute = "Complete Geometry"

    Public Const sPlotModelRegion = "Plot Model Region"

    ''' <summary>
    ''' Name length limits of 16 characters each for rivers, reaches and junctions, published for
    ''' callers; nothing in this file checks a name against them.
    ''' </summary>
    Public Const MaxRiverNameLength = 16
    Public Const MaxReachNameLength = 16
    Public Const MaxJunctionNameLength = 16

    ''' <summary>
    ''' Backing field for HDFFileDateLastRead; it is private, so only code of this class can change
    ''' the timestamp.
    ''' </summary>
    Private _hdfFileDateLastRead As DateTime

    Public ReadOnly Property HDFFileDateLastRead As DateTime
        Get
            Return _hdfFileDateLastRead
        End Get
    End Property

    Private _terrainFilename As String
    Private _terrainLayername As String
    Private _terrain As TerrainLayer

    ''' <summary>
    ''' Public mutable collections; any caller can add or remove entries, so code that walks them
    ''' must not assume their contents are fixed.
    ''' </summary>
    Public Layers As New List(Of Layer)
    ''' <summary>
    ''' A HashSet, so adding the same layer twice keeps one entry, and a membership test does not
    ''' depend on how many layers it holds.
    ''' </summary>
    Public OnlyDataLayers As New HashSet(Of Layer)
    Public Groups As New List(Of GroupLayer)

    ''' <summary>
    ''' Shared, so one list is seen by every RASGeometry instance rather than each instance holding
    ''' its own.
    ''' </summary>
    Private Shared RenderRank As IList(Of Type)

    Private _River As RASRiver
    Private _XS As RASXS
    Private _BankLines As RASBankLines
    Private _EdgeLines As RASEdgeLines
    Private _FlowPathLines As FlowPaths

    Private _XSInterpolationSurface As RASXSInterpolationSurface
    Private _IneffectiveFlowAreas As IneffectiveFlowAreaLayer
    Private _BlockedObstructions As BlockedObstructionLayer
    Private _InterpolationSurfaceM As InterpolationSurfaceMLayer
    Private _RiverStationing As RiverStations
    Private _Junctions As RASJunction

    Private _Structures As StructureLayer
    Private _BridgesCulverts As BridgesCulvertsLayer
    Private _BridgesCulvertsCulvertGroups As VirtualGeometryFeatureLayer
    Private _BridgesCulvertsCulvertBarrels As VirtualGeometryFeatureLayer
    Private _InlineStructures As InlineStructureLayer
    Private _InlineGateGroups As VirtualGeometryFeatureLayer
    Private _InlineGateOpenings As VirtualGeometryFeatureLayer
    Private _InlineCulvertGroups As VirtualGeometryFeatureLayer
    Private _InlineCulvertBarrels As VirtualGeometryFeatureLayer
    Private _InlineRatingCurves As VirtualGeometryFeatureLayer
    Private _InlineFlowTimeSeries As VirtualGeometryFeatureLayer
    Private _LateralStructures As LateralStructureLayer
    Private _LateralGateGroups As VirtualGeometryFeatureLayer
    Private _LateralGateOpenings As VirtualGeometryFeatureLayer
    Private _LateralCulvertGroups As VirtualGeometryFeatureLayer
    Private _LateralCulvertBarrels As VirtualGeometryFeatureLayer
    Private _LateralRatingCurves As VirtualGeometryFeatureLayer
    Private _LateralFlowTimeSeries As VirtualGeometryFeatureLayer
    Private _SA2DStructures As SA2DStructureLayer
    Private _SA2DGateGroups As VirtualGeometryFeatureLayer
    Private _SA2DGateOpenings As VirtualGeometryFeatureLayer
    Private _SA2DCulvertGroups As VirtualGeometryFeatureLayer
    Private _SA2DCulvertBarrels As VirtualGeometryFeatureLayer
    Private _SA2DRatingCurves As VirtualGeometryFeatureLayer
    Private _SA2DFlowTimeSeries As VirtualGeometryFeatureLayer

    Private _StructureTimeSeries As TimeSeriesOutlet
    Private _StructureRatingCurves As RatingCurveOutlet
    Private _CulvertGroups As CulvertGroupLayer
    Private _GateGroups As GateGroupLayer
    Private _CulvertBarrels As CulvertBarrelLayer
    Private _GateOpenings As GateOpeningLayer

    Private _PumpStations As PumpStationLayer
    Private _PumpGroups As PumpGroupLayer
    Private _Pumps As PumpLayer

    Private _StorageArea As RASStorageArea
    Private _D2FlowArea As RASD2FlowArea
    Private _MeshPerimeters As MeshPerimeterLayer
    Private _MeshPoints As MeshPointLayer
    Private _BreakLines As RASBreakLines
    Private _MeshRegions As MeshRegionLayer

    Private _LandCoverRegions As RasLandCoverRegions
    Private _LandCoverManningsN As FinalNValueLayer
    Private _BoundaryConditionLines As RASBoundaryConditionLines
    Private _InitialConditionPoints As RASInitialConditionsPoints
    Private _ReferencePoints As RASReferencePoints
    Private _ReferenceLines As RasReferenceLines
    Private _PipeLinks As RASPipeLinks
    Private _PipeNodes As RASPipeNodes
    Private _Errors As RASErrors

    Private _mapPixels As RASGeometryMapPoints

    Private _nominalLength As Double
    Private _isResult As Boolean
    Private _SIUnits As Boolean
    Private _filterToleranceXY As Double
    ''' <summary>
    ''' Shared like RenderRank: one map from a layer type to a name, common to all instances.
    ''' </summary>
    Private Shared GeometryLayerNameMap As Dictionary(Of Type, String)

    Private _layerLoaded As Boolean

    ''' <summary>
    ''' Editing is allowed exactly when IsResultFile is false, so a geometry opened as a result
    ''' cannot be edited through this layer.
    ''' </summary>
    Public Overrides ReadOnly Property CanEdit As Boolean
        Get
            Return Not IsResultFile
        End Get
    End Property

    ''' <summary>
    ''' Always False, so this layer can never be deleted through the generic layer interface,
    ''' whatever its state.
    ''' </summary>
    Public Overrides ReadOnly Property CanDelete As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' controls if this can be moved to another level in the tree view
    ''' </summary>
    ''' <remarks></remarks>
    Private _CanMoveToAnotherLevel As Boolean

    ''' <summary>
    ''' can this layer be renamed?
    ''' </summary>
    ''' <remarks></remarks>
    Private _CanRename As Boolean

    ''' <summary>
    ''' This is the text for the Layer Propeties...
    ''' used to summarize what's been loaded or changed for the model.
    ''' </summary>
    ''' <remarks></remarks>
    Private _LayerPropertiesText As String

    ''' <summary>
    ''' used to hold the 2D Manning's Nubered Air Regions 
    ''' </summary>
    ''' <remarks></remarks>
    Private _nValueAssociation As GeometryAssociation
    ''' <summary>
    ''' Resamplers and rasterizers are kept per parameter (n value, infiltration, percent
    ''' impervious), each beside its own GeometryAssociation.
    ''' </summary>
    Private _landCoverResampler As Geospatial.Rasters.Classifications.ParameterResampler
    Private _NValueRasterizationLayer As InterpretationRasterizerLayer

    Private _infiltrationAssociation As GeometryAssociation
    ''' <summary>
    ''' Maybe this should be in here for the time being.
    ''' </summary>
    ''' <remarks></remarks>
    Private _InfiltrationOverrideRegions As InterpretationOverrideLayer
    Private _InfiltrationRasterizer As InterpretationRasterizerLayer
    Private _infiltrationParameterResampler As Geospatial.Rasters.Classifications.ParameterResampler

    Private _impervAssociation As GeometryAssociation
    Private _impervParameterResampler As Geospatial.Rasters.Classifications.ParameterResampler
    Private _PercentImperviousOverrideRegions As InterpretationOverrideLayer
    Private _PercentImperviousRasterizer As InterpretationRasterizerLayer

    ''' <summary>
    ''' used to hold the sediment soils data
    ''' </summary>
    Private _sedimentSoilsAssociation As GeometryAssociation

    ''' <summary>
    ''' cross sections distance from and to a given river reach.
    ''' </summary>
    ''' <remarks></remarks>
    Private _XSsIntersectsRivers As XSLSIntersectionData

    ''' <summary>
    ''' One intersection record per pairing: structures with rivers, and cross sections with edges,
    ''' banks and flow paths, next to the cross-section-with-river record above.
    ''' </summary>
    Private _StructuresIntersectsRivers As XSLSIntersectionData
    Private _XSsIntersectsEdges As XSLSIntersectionData
    Private _XSsIntersectsBanks As XSLSIntersectionData
    Private _XSsIntersectsFlowPaths As XSLSIntersectionData

    ''' <summary>
    ''' Read-only accessors over the private sublayer fields; each returns Nothing until StreamIn or
    ''' other code of the class assigns its field, and callers get the same instance the class
    ''' holds, not a copy of the reference's target.
    ''' </summary>
    Public ReadOnly Property River As RASRiver
        Get
            Return _River
        End Get
    End Property

    Public ReadOnly Property XS As RASXS
        Get
            Return _XS
        End Get
    End Property

    Public ReadOnly Property BankLines As RASBankLines
        Get
            Return _BankLines
        End Get
    End Property

    Public ReadOnly Property EdgeLines As RASEdgeLines
        Get
            Return _EdgeLines
        End Get
    End Property

    Public ReadOnly Property FlowPathLines As FlowPaths
        Get
            Return _FlowPathLines
        End Get
    End Property

    Public ReadOnly Property XSInterpolationSurface As RASXSInterpolationSurface
        Get
            Return _XSInterpolationSurface
        End Get
    End Property

    Public ReadOnly Property IneffectiveFlowAreas As IneffectiveFlowAreaLayer
        Get
            Return _IneffectiveFlowAreas
        End Get
    End Property

    Public ReadOnly Property BlockedObstructions As BlockedObstructionLayer
        Get
            Return _BlockedObstructions
        End Get
    End Property

    Public ReadOnly Property InterpolationSurfaceM As InterpolationSurfaceMLayer
        Get
            Return _InterpolationSurfaceM
        End Get
    End Property

    Public ReadOnly Property RiverStationing As RiverStations
        Get
            Return _RiverStationing
        End Get
    End Property

    Public ReadOnly Property Junctions As RASJunction
        Get
            Return _Junctions
        End Get
    End Property

    Public ReadOnly Property Structures As StructureLayer
        Get
            Return _Structures
        End Get
    End Property

    Public ReadOnly Property BridgesCulverts As BridgesCulvertsLayer
        Get
            Return _BridgesCulverts
        End Get
    End Property

    Public ReadOnly Property BridgesCulvertsCulvertGroups As VirtualGeometryFeatureLayer
        Get
            Return _BridgesCulvertsCulvertGroups
        End Get
    End Property

    Public ReadOnly Property BridgesCulvertsCulvertBarrels As VirtualGeometryFeatureLayer
        Get
            Return _BridgesCulvertsCulvertBarrels
        End Get
    End Property

    Public ReadOnly Property InlineStructures As InlineStructureLayer
        Get
            Return _InlineStructures
        End Get
    End Property

    Public ReadOnly Property InlineGateGroups As VirtualGeometryFeatureLayer
        Get
            Return _InlineGateGroups
        End Get
    End Property

    Public ReadOnly Property InlineGateOpenings As VirtualGeometryFeatureLayer
        Get
            Return _InlineGateOpenings
        End Get
    End Property

    Public ReadOnly Property InlineCulvertGroups As VirtualGeometryFeatureLayer
        Get
            Return _InlineCulvertGroups
        End Get
    End Property

    Public ReadOnly Property InlineCulvertBarrels As VirtualGeometryFeatureLayer
        Get
            Return _InlineCulvertBarrels
        End Get
    End Property

    Public ReadOnly Property InlineRatingCurves As VirtualGeometryFeatureLayer
        Get
            Return _InlineRatingCurves
        End Get
    End Property

    Public ReadOnly Property InlineFlowTimeSeries As VirtualGeometryFeatureLayer
        Get
            Return _InlineFlowTimeSeries
        End Get
    End Property

    Public ReadOnly Property LateralStructures As LateralStructureLayer
        Get
            Return _LateralStructures
        End Get
    End Property

    Public ReadOnly Property LateralGateGroups As VirtualGeometryFeatureLayer
        Get
            Return _LateralGateGroups
        End Get
    End Property

    Public ReadOnly Property LateralGateOpenings As VirtualGeometryFeatureLayer
        Get
            Return _LateralGateOpenings
        End Get
    End Property

    Public ReadOnly Property LateralCulvertGroups As VirtualGeometryFeatureLayer
        Get
            Return _LateralCulvertGroups
        End Get
    End Property

    Public ReadOnly Property LateralCulvertBarrels As VirtualGeometryFeatureLayer
        Get
            Return _LateralCulvertBarrels
        End Get
    End Property

    Public ReadOnly Property LateralRatingCurves As VirtualGeometryFeatureLayer
        Get
            Return _LateralRatingCurves
        End Get
    End Property

    Public ReadOnly Property LateralFlowTimeSeries As VirtualGeometryFeatureLayer
        Get
            Return _LateralFlowTimeSeries
        End Get
    End Property

    Public ReadOnly Property SA2DStructures As SA2DStructureLayer
        Get
            Return _SA2DStructures
        End Get
    End Property

    Public ReadOnly Property SA2DGateGroups As VirtualGeometryFeatureLayer
        Get
            Return _SA2DGateGroups
        End Get
    End Property

    Public ReadOnly Property SA2DGateOpenings As VirtualGeometryFeatureLayer
        Get
            Return _SA2DGateOpenings
        End Get
    End Property

    Public ReadOnly Property SA2DCulvertGroups As VirtualGeometryFeatureLayer
        Get
            Return _SA2DCulvertGroups
        End Get
    End Property

    Public ReadOnly Property SA2DCulvertBarrels As VirtualGeometryFeatureLayer
        Get
            Return _SA2DCulvertBarrels
        End Get
    End Property

    Public ReadOnly Property SA2DRatingCurves As VirtualGeometryFeatureLayer
        Get
            Return _SA2DRatingCurves
        End Get
    End Property

    Public ReadOnly Property SA2DFlowTimeSeries As VirtualGeometryFeatureLayer
        Get
            Return _SA2DFlowTimeSeries
        End Get
    End Property

    Public ReadOnly Property StructureTimeSeries As TimeSeriesOutlet
        Get
            Return _StructureTimeSeries
        End Get
    End Property

    Public ReadOnly Property StructureRatingCurves As RatingCurveOutlet
        Get
            Return _StructureRatingCurves
        End Get
    End Property

    Public ReadOnly Property CulvertGroups As CulvertGroupLayer
        Get
            Return _CulvertGroups
        End Get
    End Property

    Public ReadOnly Property GateGroups As GateGroupLayer
        Get
            Return _GateGroups
        End Get
    End Property

    Public ReadOnly Property CulvertBarrels As CulvertBarrelLayer
        Get
            Return _CulvertBarrels
        End Get
    End Property

    Public ReadOnly Property GateOpenings As GateOpeningLayer
        Get
            Return _GateOpenings
        End Get
    End Property

    Public ReadOnly Property PumpStations As PumpStationLayer
        Get
            Return _PumpStations
        End Get
    End Property

    Public ReadOnly Property PumpGroups As PumpGroupLayer
        Get
            Return _PumpGroups
        End Get
    End Property

    Public ReadOnly Property Pumps As PumpLayer
        Get
            Return _Pumps
        End Get
    End Property

    Public ReadOnly Property StorageArea As RASStorageArea
        Get
            Return _StorageArea
        End Get
    End Property

    Public ReadOnly Property D2FlowArea As RASD2FlowArea
        Get
            Return _D2FlowArea
        End Get
    End Property

    Public ReadOnly Property MeshPerimeters As MeshPerimeterLayer
        Get
            Return _MeshPerimeters
        End Get
    End Property

    Public ReadOnly Property MeshPoints As MeshPointLayer
        Get
            Return _MeshPoints
        End Get
    End Property

    Public ReadOnly Property BreakLines As RASBreakLines
        Get
            Return _BreakLines
        End Get
    End Property

    Public ReadOnly Property MeshRegions As MeshRegionLayer
        Get
            Return _MeshRegions
        End Get
    End Property

    Public ReadOnly Property LandCoverRegions As RasLandCoverRegions
        Get
            Return _LandCoverRegions
        End Get
    End Property

    Public ReadOnly Property LandCoverManningsN As FinalNValueLayer
        Get
            Return _LandCoverManningsN
        End Get
    End Property

    Public ReadOnly Property BoundaryConditionLines As RASBoundaryConditionLines
        Get
            Return _BoundaryConditionLines
        End Get
    End Property

    Public ReadOnly Property InitialConditionPoints As RASInitialConditionsPoints
        Get
            Return _InitialConditionPoints
        End Get
    End Property

    Public ReadOnly Property ReferencePoints As RASReferencePoints
        Get
            Return _ReferencePoints
        End Get
    End Property

    Public ReadOnly Property ReferenceLines As RasReferenceLines
        Get
            Return _ReferenceLines
        End Get
    End Property

    Public ReadOnly Property PipeLinks As RASPipeLinks
        Get
            Return _PipeLinks
        End Get
    End Property

    Public ReadOnly Property PipeNodes As RASPipeNodes
        Get
            Return _PipeNodes
        End Get
    End Property

    Public ReadOnly Property Errors As RASErrors
        Get
            Return _Errors
        End Get
    End Property

    ''' <summary>
    ''' Writes the filename, the result flag and then fourteen sublayers, each by its own Stream
    ''' method; the order here is the binary format, and StreamIn reads it back in exactly this
    ''' order, so adding, removing or moving a line here needs the same change there.
    ''' </summary>
    Public Sub StreamOut(bw As BinaryWriter) Implements IStreamableObject.StreamOut
        Pipe.WriteString(bw, SourceFilename)
        ' Writes the private field rather than a property, so the flag is stored exactly as this
        ' instance holds it; StreamIn reads it back with ReadBoolean at the same position.
        bw.Write(_isResult)
        ' From here each sublayer must be non-null; a missing one throws a NullReferenceException
        ' part way through, leaving a partial stream in the writer.
        River.Stream(bw)
        XS.Stream(bw)
        IneffectiveFlowAreas.Stream(bw)
        BlockedObstructions.Stream(bw)
        BankLines.Stream(bw)
        FlowPathLines.Stream(bw)
        EdgeLines.Stream(bw)
        XSInterpolationSurface.Stream(bw)
        D2FlowArea.Stream(bw)
        StorageArea.Stream(bw)
        Junctions.Stream(bw)
        RiverStationing.Stream(bw)
        ' Only the Structures layer is written; the culvert, gate, pump and other structure
        ' sublayers declared above are not part of this stream.
        Structures.Stream(bw)
        BoundaryConditionLines.Stream(bw)
    End Sub

    ''' <summary>
    ''' Rebuilds the geometry from a stream written by StreamOut, reading fields in the same order;
    ''' each sublayer comes from a shared Stream factory on its type that receives Me as the owning
    ''' geometry, and each assignment replaces whatever sublayer the field held before.
    ''' </summary>
    Public Sub StreamIn(br As BinaryReader) Implements IStreamableObject.StreamIn
        SourceFilename = Pipe.ReadString(br)
        ' Sets the backing field directly, so no property logic runs while the result flag is
        ' restored.
        _isResult = br.ReadBoolean()
        _River = RASRiver.Stream(br, Me)
        _XS = RASXS.Stream(br, Me)
        _IneffectiveFlowAreas = IneffectiveFlowAreaLayer.Stream(br, Me)
        _BlockedObstructions = BlockedObstructionLayer.Stream(br, Me)
        _BankLines = RASBankLines.Stream(br, Me)
        _FlowPathLines = FlowPaths.Stream(br, Me)
        _EdgeLines = RASEdgeLines.Stream(br, Me)
        _XSInterpolationSurface = RASXSInterpolationSurface.Stream(br, Me)
        ' D2FlowArea must be read before the last line of this method, because the mesh perimeter
        ' layer is built from it.
        _D2FlowArea = RASD2FlowArea.Stream(br, Me)
        _StorageArea = RASStorageArea.Stream(br, Me)
        _Junctions = RASJunction.Stream(br, Me)
        _RiverStationing = RiverStations.Stream(br, Me)
        _Structures = StructureLayer.Stream(br, Me)
        _BoundaryConditionLines = RASBoundaryConditionLines.Stream(br, Me)
        ' Perimeters are not stored in the stream; a new layer is built over the just-read 2D flow
        ' area each time, so moving this line above the D2FlowArea read would pass it Nothing or a
        ' stale layer.
        _MeshPerimeters = New MeshPerimeterLayer(D2FlowArea)
    End Sub

    ''' <summary>
    ''' Fills the same fourteen sublayers that StreamOut covers from the HDF file named by
    ''' SourceFilename; when SourceFileExists is false the method does nothing, and each sublayer
    ''' keeps whatever it held before.
    ''' </summary>
    Public Sub LoadAll()
        If SourceFileExists Then
            ' One reader is opened for all fourteen loads and the Using block disposes it when
            ' they finish or when any load throws.
            Using h5r As New H5Assist.VB.H5Reader(SourceFilename)
                ' The order matches StreamOut and StreamIn; if one LoadOne throws, the layers
                ' before it are loaded, that layer has been emptied, and the layers after it are
                ' untouched, with the exception passed on to the caller.
                LoadOne(River, h5r)
                LoadOne(XS, h5r)
                LoadOne(IneffectiveFlowAreas, h5r)
                LoadOne(BlockedObstructions, h5r)
                LoadOne(BankLines, h5r)
                LoadOne(FlowPathLines, h5r)
                LoadOne(EdgeLines, h5r)
                LoadOne(XSInterpolationSurface, h5r)
                LoadOne(D2FlowArea, h5r)
                LoadOne(StorageArea, h5r)
                LoadOne(Junctions, h5r)
                LoadOne(RiverStationing, h5r)
                LoadOne(Structures, h5r)
                LoadOne(BoundaryConditionLines, h5r)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Replaces one layer's features with those read from the open HDF reader; the layer must also
    ''' implement IGeometryLayer, otherwise the cast below throws an InvalidCastException after the
    ''' table has already been emptied.
    ''' </summary>
    Private Sub LoadOne(ftLayer As FeatureLayer, h5r As H5Assist.VB.H5Reader)
        ' Runs before the suppression switches are set, so emptying the table happens with the
        ' layer's usual notices in effect and the read always starts from an empty table rather
        ' than adding to old features.
        ftLayer.InitializeEmptyFeatureTable()
        ' Both suppression switches are set before the read and are cleared again when this
        ' method returns, even if the read throws.
        ftLayer.SuppressTableReload(True)
        ftLayer.SuppressFeatureChanged(True)
        Try
            ' The read itself is delegated to the layer through IGeometryLayer, so what is read
            ' from the HDF file and how depends on each layer type; this method only sets up and
            ' restores the notice switches around it.
            CType(ftLayer, IGeometryLayer).HDFLoadFeatureTable(h5r)
        Finally
            ' The switches are cleared in the reverse order from how they were set,
            ' feature-changed first and table-reload second.
            ftLayer.SuppressFeatureChanged(False)
            ftLayer.SuppressTableReload(False)
        End Try
    End Sub
End Class
