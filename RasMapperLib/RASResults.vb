' Wraps one hydraulic results HDF5 file as a map layer. LoadFileStructure works out whether the
' file holds unsteady, quasi-unsteady or steady results, then parses its output blocks and profile
' list, and caches that work against the file's last write time. The geometry and event-condition
' child layers and the result maps hang under this layer, and XML or binary streaming rebuild the
' same tree; StreamOutInternal and StreamInInternal must keep the same field order. ComputeSwitch
' and ComputeSwitchTimeSeries hand value computation to renderer classes and can replace the -9999
' no-data marker for graphing. Single-column time series are read from the post-processor's file,
' which is filled on demand before the read.
Imports Geospatial.GDALAssist
Imports H5Assist
Imports H5Assist.VB
Imports H5Reader = H5Assist.VB.H5Reader
Imports H5Writer = H5Assist.VB.H5Writer
Imports Mapping = RasMapperLib.Mapping
Imports Utility.Extensions

''' <summary>
''' This represents a GARNEMEX-RAS "Results..." output (p##.x##.hdf) file
''' </summary>
''' <remarks>
''' <para>When ever possible, this class will get information
''' directly from the HDF5 data structure.</para>
''' </remarks>
Public Class RASResults
    Inherits Layer
    Implements Utility.Systems.IStreamableObject

#Region "HDF5 file structure definitions"
    ''' <summary>
    ''' Chosen in LoadFileStructure from which results group exists. Unknown covers files with none
    ''' of the recognised groups, including uncertainty-analysis files, and makes the structure load
    ''' report failure.
    ''' </summary>
    Public Enum HydraulicsComputeMethod
        Steady
        Unsteady
        Quasi
        Unknown
    End Enum
    ''' <summary>
    ''' Dataset-name suffixes that begin with a slash and are appended to a group or feature path,
    ''' as TryGetGlobalMinMaxWSEL does with sWaterSurface after a 2D area name.
    ''' </summary>
    Public Const sWaterSurface As String = "/Water Surface"
    Public Const sMaxWaterSurface As String = "/Maximum Water Surface"
    Public Const sMinWaterSurface As String = "/Minimum Water Surface"
    Public Const sMaxChannelVelocity As String = "/Maximum Channel Velocity"
    Public Const sIncreasingValues As String = "Increasing Regions Values"
    Public Const sIncreasingInfo As String = "Increasing Regions Info"
    Public Const sIncreasingMinMaxWS As String = "Increasing Regions Min Max WS"
    Public Const sDepth As String = "/Depth"
    Public Const sFlow As String = "/Flow"
    Public Const sFaceVelocity As String = "/Face Velocity"
    Public Const sMaxFaceVelocity As String = "/Maximum Face Velocity"
    Public Const sMinFaceVelocity As String = "/Minimum Face Velocity"
    Public Const sNodeXVelocity As String = "/Node X Vel"
    Public Const sNodeYVelocity As String = "/Node Y Vel"
    Public Const sCrossSections As String = "/Cross Sections"
    Public Const sSedXS As String = "/Cross Section SE"
    Public Const sStorageAreas As String = "/Storage Areas"
    Public Const sD2FlowAreas As String = "/2D Flow Areas"
    ''' <summary>
    ''' LoadFileStructure tests sResultsUnsteady, sResultsQuasi and sResultsSteady in that order, so
    ''' a file holding more than one of these groups takes the method of the first match.
    ''' </summary>
    Public Const sResults As String = "Results"
    Public Const sResultsUnsteady As String = "Results/Unsteady"
    Public Const sResultsSteady As String = "Results/Steady"
    Public Const sResultsQuasi As String = "Results/Sediment"
    ''' <summary>
    ''' ComputeCompleted reads the Solution attribute on these summary groups; LoadFileStructure
    ''' reads the same attribute through a path with a trailing slash.
    ''' </summary>
    Public Const sResultsUnsteadySummary As String = "Results/Unsteady/Summary"
    Public Const sResultsSteadySummary As String = "Results/Steady/Summary"
    Public Const sUnsteadyGeometryInfo As String = "Results/Unsteady/Geometry Info"
    Public Const sSteadyGeometryInfo As String = "Results/Steady/Output/Geometry Info"
    Public Const sUnsteadyOutputBlocks As String = "Results/Unsteady/Output/Output Blocks"
    Public Const sUnsteadyBaseOutput As String = "Results/Unsteady/Output/Output Blocks/Base Output"
    Public Const sUnsteadyDSSHydrographOutput As String = "Results/Unsteady/Output/Output Blocks/DSS Hydrograph Output"
    Public Const sUnsteadyDSSProfileOutput As String = "Results/Unsteady/Output/Output Blocks/DSS Profile Output"
    Public Const sSteadyBaseGroup As String = "Results/Steady/Output/Output Blocks/Base Output"
    Public Const sUnsteadySedimentOutputBlocksGroup As String = "Results/Unsteady/Output/Output Blocks"
    ''' <summary>
    ''' Presence of this group marks a file as unsteady sediment and triggers loading of grain class
    ''' names; sQuasiSedimentBaseGroup plays the same role for quasi-unsteady files, minus the
    ''' sediment flag.
    ''' </summary>
    Public Const sUnsteadySedimentBaseGroup As String = "Results/Unsteady/Output/Output Blocks/Sediment/Sediment Time Series"
    Public Const sUnsteadySedimentCrossSectionsAll As String = "Results/Unsteady/Output/Output Blocks/Sediment/Sediment Time Series/Cross Sections"
    Public Const sUnsteadySedimentXSBaseGroup As String = "Results/Unsteady/Output/Output Blocks/Sediment SE/Sediment Time Series"
    Public Const sUnsteadySedimentXSOutput As String = "Results/Unsteady/Output/Output Blocks/Sediment SE/Sediment Time Series/Cross Section SE"
    Public Const sQuasiSedimentOutputBlockGroup As String = "Results/Sediment/Output Blocks"
    Public Const sQuasiSedimentBaseGroup As String = "Results/Sediment/Output Blocks/Sediment/Sediment Time Series"
    Public Const sQuasiSedimentCrossSectionsAll As String = "Results/Sediment/Output Blocks/Sediment SE/Sediment Time Series"
    Public Const sQuasiSedimentXSOutput As String = "Results/Sediment/Output Blocks/Sediment SE/Sediment Time Series/Cross Section SE"
    Public Const sUnsteadySummaryGroup As String = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output"
    ''' <summary>
    ''' Readers in this class take row 0 of these summary datasets, with one column per cross
    ''' section or storage area.
    ''' </summary>
    Public Const sUnsteadySummaryXSMaxWaterSurface As String = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Maximum Water Surface"
    Public Const sUnsteadySummaryXSMinWaterSurface As String = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Minimum Water Surface"
    Public Const sUnsteadySummaryXSMaxVelocity As String = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Maximum Channel Velocity"
    Public Const sUnsteadySummarySAMaxWaterSurface As String = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Storage Areas/Maximum Water Surface"
    Public Const sUnsteadySummarySAMinWaterSurface As String = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Storage Areas/Minimum Water Surface"
    Public Const sUnsteadySummaryD2Group As String = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/2D Flow Areas"
    Public Const sUnsteadyProfileGroup As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series"
    Public Const sUnsteadyProfileXSWaterSurface As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface"
    Public Const sUnsteadyProfileSAWaterSurface As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Storage Areas/Water Surface"
    Public Const sUnsteadyProfileSAFlow As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Storage Areas/Flow"
    Public Const sUnsteadyProfileD2Group As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/2D Flow Areas"
    Public Const sUnsteadyProfileXSFlow As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Flow"
    Public Const sUncertaintyAnalysisGroup As String = "Results/Uncertainty Analysis"
    Public Const sUncertaintyAnalysisXSWaterSurface As String = "Results/Uncertainty Analysis/Cross Sections"
    Public Const sSteadyProfileGroup As String = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles"
    Public Const sSteadyProfileXSWaterSurface As String = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/Water Surface"
    Public Const sSteadyProfileSAWaterSurface As String = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Storage Areas/Water Surface"
    Public Const sSteadyProfileD2Group As String = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/2D Flow Areas"
    Public Const sSteadyProfileXSFlow As String = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/Flow"
    ''' <summary>
    ''' Read into _sedimentGrainClasses as either a one-dimensional list or the first row of a
    ''' two-dimensional table; see H5ReadStringColumn.
    ''' </summary>
    Public Const sSedimentGrainClassNames As String = "Event Conditions/Sediment/Grain Class Names"
    ''' <summary>
    ''' Group holding the plan title, file names, short ID and simulation start and end attributes,
    ''' read by ReadPlanAttributes and PlanShortID.
    ''' </summary>
    Private Const sPlanInformationGroupName As String = "Plan Data/Plan Information"
    ''' <summary>
    ''' These attribute names are applied to cross-section, storage-area and 2D-mesh datasets alike,
    ''' each read as one bound for the whole dataset.
    ''' </summary>
    Private Const MinimumCrossSectionWSAttribute As String = "Minimum Value of Data Set"
    Private Const MaximumCrossSectionWSAttribute As String = "Maximum Value of Data Set"
    Public Enum TreeViewGeometryMode
        Reaches
        XS
    End Enum
#End Region

    Public Shared MinWSPlotTolerance As Single = 0.001
    Public Shared UseFaceCentroidAdjustment As Boolean = False
    Public Shared UsePixelByPixelDV As Boolean = True
    Public UseInitialConditions As Boolean = False
    Public ApproachFactor As Single = 0.5
    Public NumberIterations As Integer = 1000

    ''' <summary>
    ''' Set by LoadFileStructure or StreamInInternal. SteadyHydraulics, UnsteadyHydraulics and
    ''' QuasiUnsteadyHydraulics are comparisons against it, and they select dataset paths throughout
    ''' the class.
    ''' </summary>
    Public ReadOnly Property HydraulicComputeMethod As HydraulicsComputeMethod
        Get
            Return _hydraulicsComputeMethod
        End Get
    End Property
    ''' <summary>
    ''' Starts True and is cleared only when the plan short ID read from the file is empty; a later
    ''' successful load does not set it back.
    ''' </summary>
    Private _loadedSuccessfully As Boolean = True
    ''' <summary>
    ''' Last write time of the file at the last successful structure load. LoadFileStructure skips
    ''' all work while this matches the file's current time, and LoadingError resets it so the next
    ''' call parses again.
    ''' </summary>
    Private _structureTime As DateTime = DateTime.MinValue
    Private _hydraulicsComputeMethod As HydraulicsComputeMethod
    Private _unsteadySediment As Boolean = False

    Public Property Geometry() As RASGeometry

    Public Property EventConditions As RASEventConditions

    ''' <summary>
    ''' Stores the user defined depth, velocity and Wse maps in batch rascontrol files. Creates if needed.
    ''' </summary>
    Public Property UserDefinedMaps As GroupLayer
    Public ReadOnly Property LoadedSuccessfully() As Boolean
        Get
            Return _loadedSuccessfully
        End Get
    End Property

    ''' <summary>
    ''' Parsed output block collection. It is Nothing until a load or stream-in, and LoadingError
    ''' replaces it with a freshly constructed collection, which discards profiles from an earlier
    ''' load.
    ''' </summary>
    Private _outputBlocks As OutputBlockCollection
    Public ReadOnly Property OutputBlocks As OutputBlockCollection
        Get
            Return _outputBlocks
        End Get
    End Property
    Public ReadOnly Property BaseOutputTimes As TimeProfile
        Get
            Return _outputBlocks?.BaseOutput
        End Get
    End Property
    Private _LayerPropertiesText As String = "RAS Results Information"
    Public Overrides ReadOnly Property LayerPropertiesText As String
        Get
            Return _LayerPropertiesText
        End Get
    End Property

    Private _planAttributes As PlanAttributes
    Public ReadOnly Property PlanAttributes As PlanAttributes
        Get
            ' Read lazily on first access by opening the file by name; LoadFileStructure later
            ' overwrites it with values read through its own open reader.
            If _planAttributes Is Nothing Then
                _planAttributes = ReadPlanAttributes(Me.SourceFilename)
            End If
            Return _planAttributes
        End Get
    End Property

    ''' <summary>
    ''' LoadFileStructure sets this True when the summary Solution attribute contains Finished
    ''' Successfully, or unconditionally for quasi-unsteady files, and never sets it back to False.
    ''' </summary>
    Public Property RanSuccessfully As Boolean = False
    ''' <summary>
    ''' _SIUnits is only ever set True, by ReadUnitsSystem or StreamIn. An empty _UnitsSystemLabel
    ''' means the root Units System attribute has not been read successfully yet.
    ''' </summary>
    Private _SIUnits As Boolean
    Private _UnitsSystemLabel As String = ""
    Private _flowDistribution As RasMapperLib.Render.FlowDistributionData = Nothing
    ''' <summary>
    ''' Grain class names. This stays Nothing unless a sediment base group exists; in that case it
    ''' starts as a one-slot array, which H5ReadStringColumn replaces when the names dataset is
    ''' present.
    ''' </summary>
    Private _sedimentGrainClasses() As String = Nothing
    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return _DefaultLayerName
        End Get
    End Property
    Private _DefaultLayerName As String = "Result"
    Private _shouldWatchForUpdates As Boolean
    Private _watcher As System.IO.FileSystemWatcher
    Private _fileUpToDate As Boolean
    ''' <summary>
    ''' Leaves Geometry, EventConditions and the output blocks unset; StreamIn fills them
    ''' afterwards.
    ''' </summary>
    Public Sub New()
    End Sub
    Private _postProcessor As PostProcessor
    ''' <summary>
    ''' Creates one post-processor per results object on the first call and reuses it after that;
    ''' the time-series readers use its file as a cache.
    ''' </summary>
    Public Function GetPostProcessor() As PostProcessor
        If _postProcessor Is Nothing Then
            _postProcessor = New PostProcessor(Me)
        End If
        Return _postProcessor
    End Function
    ''' <summary>
    ''' The order matters. Reading PlanAttributes lazily loads plan data for the display name,
    ''' LoadFileStructure then parses the results, and only after that are the geometry and
    ''' event-condition children created and inserted.
    ''' </summary>
    Public Sub New(filename As String)
        MyBase.New("", filename)
        Me.SetDisplayName(Me.PlanAttributes.PlanShortID)
        LoadFileStructure()
        EnsureGeometryAndEventConditions()
        Me.ToolTipText = Me.PlanAttributes.PlanTitle
    End Sub
    ''' <summary>
    ''' Loads all geometry first so that data errors are resolved before anything is written, then
    ''' writes through a buffered wrapper around the caller's writer.
    ''' </summary>
    Public Overloads Sub StreamOut(bw As System.IO.BinaryWriter) Implements Utility.Systems.IStreamableObject.StreamOut

        'To ensure that we have all our data errors resolved before the stream
        'We will do it here. StreamOutInternal may be called from GeometryDialog
        'And it passes back the geometry that is attached to RASResults.
        Geometry.LoadAll()
        Using bbw As New Utility.Extensions.BufferedBinaryWriter(bw)
            StreamOutInternal(bbw.Writer)
        End Using
    End Sub
    ''' <summary>
    ''' The field order here is the wire format that StreamInInternal reads: file name, run flag, SI
    ''' flag, plan attributes, five flags, output blocks, geometry, then event conditions. Changing
    ''' one side without the other misreads every later field.
    ''' </summary>
    Public Overloads Sub StreamOutInternal(bw As System.IO.BinaryWriter)
        Utility.Systems.Pipe.WriteString(bw, Me.SourceFilename)
        bw.Write(Me.RanSuccessfully)
        bw.Write(_SIUnits)
        Me.PlanAttributes.StreamOut(bw) 'This is read from HDF so just pipe it like a simple RASProject
        ' The compute method is written as Booleans rather than as the enum value; the fourth of
        ' the five carries the unsteady sediment flag, not a compute method.
        bw.Write(_hydraulicsComputeMethod = RASResults.HydraulicsComputeMethod.Steady)
        bw.Write(_hydraulicsComputeMethod = RASResults.HydraulicsComputeMethod.Quasi)
        bw.Write(_hydraulicsComputeMethod = RASResults.HydraulicsComputeMethod.Unsteady)
        bw.Write(_unsteadySediment)
        bw.Write(_hydraulicsComputeMethod = RASResults.HydraulicsComputeMethod.Unknown)
        ' Guarantees there is a collection to serialise even if the structure never loaded.
        If _outputBlocks Is Nothing Then
            _outputBlocks = New OutputBlockCollection
        End If
        _outputBlocks.StreamOut(bw) 'There should always be at least a base output block
        Geometry.StreamOut(bw)
        EventConditions.StreamOut(bw) 'This needs to come to set ErrorMessage
    End Sub
    Public Sub StreamIn(br As System.IO.BinaryReader) Implements Utility.Systems.IStreamableObject.StreamIn
        Using bbr As New BufferedBinaryReader(br)
            StreamInInternal(bbr.Reader)
        End Using

    End Sub

    Private Sub StreamInInternal(br As IO.BinaryReader)
        Me.SourceFilename = Utility.Systems.Pipe.ReadString(br)
        Me.RanSuccessfully = br.ReadBoolean
        _SIUnits = br.ReadBoolean
        _planAttributes = New PlanAttributes
        _planAttributes.StreamIn(br)
        ' Reads the five Booleans in the order StreamOutInternal wrote them.
        Dim steadyStreamed As Boolean = br.ReadBoolean
        Dim quasiStreamed As Boolean = br.ReadBoolean
        Dim unsteadyStreamed As Boolean = br.ReadBoolean
        _unsteadySediment = br.ReadBoolean
        Dim unknownStreamed As Boolean = br.ReadBoolean
        ' The first true flag among steady, quasi and unsteady wins. The streamed unknown flag is
        ' read only to keep the stream position, and any other combination yields Unknown.
        ' Example: flags False, False, True give Unsteady.
        If steadyStreamed Then
            _hydraulicsComputeMethod = HydraulicsComputeMethod.Steady
        ElseIf quasiStreamed Then
            _hydraulicsComputeMethod = HydraulicsComputeMethod.Quasi
        ElseIf unsteadyStreamed Then
            _hydraulicsComputeMethod = HydraulicsComputeMethod.Unsteady
        Else
            _hydraulicsComputeMethod = HydraulicsComputeMethod.Unknown
        End If
        ' Each child object is created fresh and linked back to this results object before its own
        ' data is streamed in.
        _outputBlocks = New OutputBlockCollection
        _outputBlocks.StreamIn(br)
        Geometry = New RASGeometry
        Geometry.Results = Me
        Geometry.StreamIn(br)
        EventConditions = New RASEventConditions
        EventConditions.Results = Me
        EventConditions.StreamIn(br) 'This needs to come to set ErrorMessage

    End Sub

    ''' <summary>
    ''' Runs LoadFileStructure after the base metadata load, so the structure reflects the file as
    ''' it is now rather than anything saved in the XML.
    ''' </summary>
    Protected Overrides Sub XMLLoadMetadata(xmlLayer As System.Xml.XmlElement)
        MyBase.XMLLoadMetadata(xmlLayer)
        LoadFileStructure()
    End Sub
    ''' <summary>
    ''' Geometry and event-condition elements are only remembered in this loop.
    ''' EnsureGeometryAndEventConditions loads them after the loop, which puts them at child
    ''' positions 0 and 1 ahead of the maps and groups.
    ''' </summary>
    Protected Overrides Sub XMLLoadChildren(xmlEl As System.Xml.XmlElement)
        Dim nodes As Xml.XmlNodeList = xmlEl.SelectNodes("Layer")
        'Wdm.Project doesn't assume these nodes are already added as children.
        'They are added in Project XMLLoad child and probably earlier.
        'The XMLLoadChildren routine is just here to enable children of this type
        'If the are saved
        Dim geometryNode As Xml.XmlElement = Nothing
        Dim eventNode As Xml.XmlElement = Nothing
        For Each xmlnd As Xml.XmlElement In nodes
            ' A failure on one child element is swallowed so that the remaining children still
            ' load.
            Try
                Dim type As String = Layer.GetTypeNameFromXML(xmlnd)
                If type.RoughlyEquals("RASResultsMap") Then
                    Dim rm As New RASResultsMap(Me)
                    rm.XMLLoad(xmlnd)
                    Me.Nodes.Add(rm)
                ElseIf type.RoughlyEquals("rasgeometry") Then
                    'Don't add geometry here yet.
                    geometryNode = xmlnd
                ElseIf type.RoughlyEquals("RASEventConditions") Then
                    'Don't add event condtions yet.
                    eventNode = xmlnd
                ElseIf type.RoughlyEquals("GroupLayer") Then
                    RecurseLoadMapGroups(xmlnd)
                Else
                    ' Any other layer type goes through the generic loader and is added only when
                    ' that loader returns an object.
                    Dim l As Layer = Layer.LoadLayerNew(xmlnd)
                    If l IsNot Nothing Then
                        Me.Nodes.Add(l)
                    End If
                End If
            Catch ex As Exception

            End Try
        Next
        ' The default depth, velocity and elevation maps are added after the saved ones, so map
        ' types already present in the XML are not duplicated.
        EnsureGeometryAndEventConditions(geometryNode, eventNode)
        EnsureDefaultMaps()
        Me.ToolTipText = Me.PlanAttributes.PlanTitle
    End Sub
    ''' <summary>
    ''' Each group found, at any depth, is added directly under this results layer rather than
    ''' inside its enclosing group. Only result maps are placed inside the group, and other child
    ''' types are ignored.
    ''' </summary>
    Private Sub RecurseLoadMapGroups(xmlEl As System.Xml.XmlElement)
        Dim groupL As New GroupLayer
        groupL.XMLLoadJustMetadata(xmlEl)
        Me.Nodes.Add(groupL)

        Dim nodes As Xml.XmlNodeList = xmlEl.SelectNodes("Layer")
        For Each xmlnd As Xml.XmlElement In nodes
            Dim type As String = Layer.GetTypeNameFromXML(xmlnd)
            If type.RoughlyEquals("RASResultsMap") Then
                Dim rm As New RASResultsMap(Me)
                rm.XMLLoad(xmlnd)
                groupL.Nodes.Add(rm)
            ElseIf type.RoughlyEquals("GroupLayer") Then
                RecurseLoadMapGroups(xmlnd)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Scans the result maps that ChildrenOfType returns and adds one map for each of depth,
    ''' velocity and elevation that is missing. Example: a results layer holding only a depth map
    ''' gains a velocity map and then an elevation map.
    ''' </summary>
    Public Sub EnsureDefaultMaps()
        Dim needsDepth As Boolean = True
        Dim needsVelocity As Boolean = True
        Dim needsWSE As Boolean = True
        For Each rm As RASResultsMap In Me.ChildrenOfType(Of RASResultsMap)()
            Select Case rm.MapType
                Case Mapping.MapTypes.Depth
                    needsDepth = False
                Case Mapping.MapTypes.Velocity
                    needsVelocity = False
                Case Mapping.MapTypes.Elevation
                    needsWSE = False
            End Select
        Next
        If needsDepth Then
            AddMap(Mapping.MapTypes.Depth)
        End If
        If needsVelocity Then
            AddMap(Mapping.MapTypes.Velocity)
        End If
        If needsWSE Then
            AddMap(Mapping.MapTypes.Elevation)
        End If
    End Sub
    ''' <summary>
    ''' Steady results start on profile 0, and every other compute method starts on the maximum
    ''' profile; the new map is appended at the end of the child list.
    ''' </summary>
    Private Sub AddMap(mt As Mapping.MapTypes)
        Dim rm As New RASResultsMap(Me, mt)
        If SteadyHydraulics Then
            rm.CurrentProfileIndex = 0
        Else
            rm.SetToMaxProfile()
        End If
        Nodes.Add(rm)
    End Sub
    ''' <summary>
    ''' Geometry is refreshed first. The structure reload then only does work when the file's write
    ''' time has changed since the last successful load.
    ''' </summary>
    Public Sub EnsureDataMatchesCurrentFileData()
        Geometry.EnsureDataMatchesCurrentFileData()
        LoadFileStructure()
    End Sub
    Private Sub UnsetTimeProfiles()
        _outputBlocks = New OutputBlockCollection
    End Sub
    ''' <summary>
    ''' Resets the structure time so the next LoadFileStructure call reads the file again, discards
    ''' parsed profiles and records the message on the layer.
    ''' </summary>
    Private Sub LoadingError(msg As String)
        _structureTime = Nothing
        UnsetTimeProfiles()
        ErrorMessage = msg
    End Sub
    ''' <summary>
    ''' Creates any missing child, optionally from saved XML, and keeps event conditions at child
    ''' index 0 and geometry at index 1. An error message from either child is copied to this layer;
    ''' the geometry message is written last, so it wins when both are set.
    ''' </summary>
    Private Sub EnsureGeometryAndEventConditions(Optional geomXML As System.Xml.XmlElement = Nothing, Optional eventXML As System.Xml.XmlElement = Nothing)
        If Geometry Is Nothing Then
            'The file has been reconstructed
            Geometry = New RASGeometry(Me)
            If geomXML IsNot Nothing Then
                'It was loaded from xml layer
                Geometry.XMLLoad(geomXML)
            End If
        End If
        If EventConditions Is Nothing Then
            EventConditions = New RASEventConditions(Me)
            If eventXML IsNot Nothing Then
                'It was loaded from xml layer
                EventConditions.XMLLoad(eventXML)
            End If
        End If
        If Not Me.Nodes.Contains(EventConditions) Then
            Me.Nodes.Insert(0, EventConditions)
        End If
        If Not EventConditions.ErrorMessage = "" Then
            ErrorMessage = EventConditions.ErrorMessage
        End If
        If Not Me.Nodes.Contains(Geometry) Then
            Me.Nodes.Insert(1, Geometry)
        End If
        If Not Geometry.ErrorMessage = "" Then
            ErrorMessage = Geometry.ErrorMessage
        End If
    End Sub
    ''' <summary>
    ''' Returns True when the structure is current or has just been loaded; every failure goes
    ''' through LoadingError and returns False. The detected compute method decides which
    ''' OutputBlockCollection parser runs, and the run-success flag comes from the summary Solution
    ''' attribute.
    ''' </summary>
    Public Function LoadFileStructure() As Boolean
        If Not Me.SourceFileExists Then
            LoadingError(Me.SourceFilename & " does not exist.")
            Return False
        End If
        ' The file is only parsed again when its last write time differs from the time recorded at
        ' the last successful load; the initial MinValue does not match a normal file time, so the
        ' first call parses.
        If _structureTime = System.IO.File.GetLastWriteTime(Me.SourceFilename) Then
            Return True 'We're still fine
        End If
        Using hr As New H5Reader(Me.SourceFilename)
            Try
                ' An empty plan short ID still lets loading continue, but the layer is named as a
                ' bad file and LoadedSuccessfully is cleared.
                Dim name As String = Me.PlanAttributes.PlanShortID
                If String.IsNullOrEmpty(name) Then
                    name = "Unknown Result (Bad file)"
                    _loadedSuccessfully = False
                End If
                Me.SetDisplayName(name)
                If hr.ExistsAsGroup(sResultsUnsteady) Then
                    _hydraulicsComputeMethod = HydraulicsComputeMethod.Unsteady
                    _outputBlocks = OutputBlockCollection.ParseUnsteady(hr)
                    Dim solutionAttribute As String = ""
                    ' This is a substring match, so both the steady and unsteady wording of the
                    ' Solution attribute count as success; a missing attribute leaves
                    ' RanSuccessfully unchanged.
                    If hr.TryReadAttributeScalar(Of String)("Results/Unsteady/Summary/", "Solution", solutionAttribute) Then
                        If solutionAttribute.Contains("Finished Successfully") Then
                            Me.RanSuccessfully = True
                        End If
                    End If
                ElseIf hr.ExistsAsGroup(sResultsQuasi) Then
                    _hydraulicsComputeMethod = HydraulicsComputeMethod.Quasi
                    _outputBlocks = OutputBlockCollection.ParseQuasiUnsteady(hr)
                    ' Quasi-unsteady files have no summary check here and are always marked as run
                    ' successfully.
                    Me.RanSuccessfully = True
                ElseIf hr.ExistsAsGroup(sResultsSteady) Then
                    _hydraulicsComputeMethod = HydraulicsComputeMethod.Steady
                    _outputBlocks = OutputBlockCollection.ParseSteady(hr)
                    Dim solutionAttribute As String = ""
                    If hr.TryReadAttributeScalar(Of String)("Results/Steady/Summary/", "Solution", solutionAttribute) Then
                        If solutionAttribute.Contains("Finished Successfully") Then
                            Me.RanSuccessfully = True
                        End If
                    End If
                ElseIf hr.ExistsAsGroup(sUncertaintyAnalysisGroup) Then
                    'Uncertainty mode can't be represented at the moment.
                    _hydraulicsComputeMethod = HydraulicsComputeMethod.Unknown
                Else
                    _hydraulicsComputeMethod = HydraulicsComputeMethod.Unknown
                End If
                ' For uncertainty and unrecognised files the parsers do not run, so the blocks are
                ' whatever an earlier load left, or Nothing. A missing base output block is
                ' reported as malformed before the compute method is checked.
                If _outputBlocks Is Nothing OrElse _outputBlocks.BaseOutput Is Nothing Then
                    LoadingError("Malformed Results dataset.")
                    Return False
                End If
                ' Sediment detection is separate from the compute method: an unsteady sediment
                ' group sets UnsteadySediment, while a quasi sediment group only loads grain class
                ' names.
                If hr.ExistsAsGroup(sUnsteadySedimentBaseGroup) Then
                    _unsteadySediment = True

                    ReDim _sedimentGrainClasses(0) 'Steady state modeling only models single grain class
                    ' If the names dataset is missing, the array keeps its single Nothing entry,
                    ' so GrainClassName(0) returns Nothing.
                    If hr.ExistsAsDataset(sSedimentGrainClassNames) Then
                        H5ReadStringColumn(hr, sSedimentGrainClassNames, _sedimentGrainClasses)
                    End If
                ElseIf hr.ExistsAsGroup(sQuasiSedimentBaseGroup) Then
                    ReDim _sedimentGrainClasses(0) 'Steady state modeling only models single grain class
                    If hr.ExistsAsDataset(sSedimentGrainClassNames) Then
                        H5ReadStringColumn(hr, sSedimentGrainClassNames, _sedimentGrainClasses)
                    End If
                End If
                ' Plan attributes are read again from the open reader so that they match the file
                ' that was just parsed.
                _planAttributes = ReadPlanAttributes(hr)
                ' The write time is recorded only when the method is known, so an Unknown file is
                ' parsed again on every call.
                If _hydraulicsComputeMethod <> HydraulicsComputeMethod.Unknown Then
                    _structureTime = System.IO.File.GetLastWriteTime(Me.SourceFilename)
                    Return True
                Else
                    LoadingError("Unknown file structure in " & Me.SourceFilename)
                    Return False
                End If
            Catch ex As Exception
                LoadingError(ex.Message)
                Return False
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Reads the root Units System attribute. Read errors are swallowed and leave the label empty,
    ''' so the UnitsSystemLabel and SIUnits getters retry on every access. Only the exact labels SI
    ''' and SI Units turn SI on.
    ''' </summary>
    Private Sub ReadUnitsSystem()
        Using hr As New H5Reader(Me.SourceFilename)
            Try
                hr.ReadAttributeScalar(Of String)("/", "Units System", _UnitsSystemLabel)
            Catch ex As Exception

            End Try
        End Using
        If (_UnitsSystemLabel = "SI") OrElse (_UnitsSystemLabel = "SI Units") Then
            _SIUnits = True
        End If
    End Sub

    ''' <summary>
    ''' Returns one left and right encroachment station pair per cross section. Steady results take
    ''' one profile row from separate left and right datasets. Unsteady results take the fixed
    ''' encroachment table and ignore the profile argument. Missing datasets or any other compute
    ''' method give Nothing.
    ''' </summary>
    Public Function ReadXSEncroachments(Optional profile As Integer = 0) As Tuple(Of Single, Single)()
        If SteadyHydraulics Then
            Const e_left As String = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/Additional Variables/Encroachment Station Left"
            Const e_right As String = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/Additional Variables/Encroachment Station Right"
            Using hr As New H5Reader(SourceFilename)
                If Not hr.ExistsAsDataset(e_left) Then
                    Return Nothing
                End If
                If Not hr.ExistsAsDataset(e_right) Then
                    Return Nothing
                End If
                Dim values_left As Single(,) = Nothing
                Dim values_right As Single(,) = Nothing
                hr.ReadRow(e_left, profile, values_left)
                hr.ReadRow(e_right, profile, values_right)
                ' One tuple per column of the row just read; column i is paired with cross section
                ' i of the geometry to get its stationing offset.
                Dim enc(values_left.GetLength(1) - 1) As Tuple(Of Single, Single)
                For i As Integer = 0 To enc.Length - 1
                    Dim station_offset As Single = Geometry.XS.GetStationingOffset(i)
                    ' If the point is xs defined adjust it by the geometry station offset.
                    If station_offset <> 0 AndAlso Not Single.IsNaN(station_offset) Then
                        ' Example: left 120.5 and right 480 with an offset of 1000 become 1120.5
                        ' and 1480; an offset of 0 or NaN leaves them as read.
                        enc(i) = New Tuple(Of Single, Single)(values_left(0, i) + station_offset, values_right(0, i) + station_offset)
                    Else
                        enc(i) = New Tuple(Of Single, Single)(values_left(0, i), values_right(0, i))
                    End If
                Next
                Return enc
            End Using
        ElseIf UnsteadyHydraulics Then
            Const e_leftLeft As String = "Plan Data/Fixed Encroachments"

            Using hr As New H5Reader(SourceFilename)
                If Not hr.ExistsAsDataset(e_leftLeft) Then
                    Return Nothing
                End If
                Dim values As Single(,) = Nothing
                hr.ReadDataset(e_leftLeft, values)
                ' In the fixed encroachment table, rows index cross sections, and columns 0 and 1
                ' hold the left and right stations.
                Dim enc(values.GetLength(0) - 1) As Tuple(Of Single, Single)
                For i As Integer = 0 To enc.Length - 1
                    Dim station_offset As Single = Geometry.XS.GetStationingOffset(i)
                    ' If the point is xs defined adjust it by the geometry station offset.
                    If station_offset <> 0 AndAlso Not Single.IsNaN(station_offset) Then
                        enc(i) = New Tuple(Of Single, Single)(values(i, 0) + station_offset, values(i, 1) + station_offset)
                    Else
                        enc(i) = New Tuple(Of Single, Single)(values(i, 0), values(i, 1))
                    End If
                Next
                Return enc
            End Using
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Reads a whole two-dimensional single-precision dataset. Unlike most readers here, it throws
    ''' instead of returning Nothing when the path is absent.
    ''' </summary>
    Public Function ReadFloatMatrix(dataSetAbsolutePath As String) As Single(,)
        Using hr As New H5Reader(SourceFilename)
            If hr.ExistsAsDataset(dataSetAbsolutePath) Then
                Dim vals(,) As Single = Nothing
                hr.ReadDataset(dataSetAbsolutePath, vals)
                Return vals
            End If
        End Using
        Throw New Exception("Failed to read HDF5 data section '" & dataSetAbsolutePath & "' because it DOES NOT EXIST.")
    End Function
    ''' <summary>
    ''' Convenience function that accepts an absolute file path or a plan title, and returns a RASResults object if successful
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function TryIdentifyResultsFile(resultIdentifier As String) As RASResults
        ' Only an existing file path produces a result. A blank identifier, a path that does not
        ' exist, or any exception while constructing the results object gives Nothing, whether or
        ' not a map folder is configured.
        Try
            If String.IsNullOrWhiteSpace(resultIdentifier) Then Return Nothing
            If System.IO.File.Exists(resultIdentifier) Then Return New RASResults(resultIdentifier)
            If String.IsNullOrEmpty(SharedData.RasMapFolder) Then Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Check to see if the HDF File has been run yet. Currently, it uses the existence of the /Results node.
    ''' This will be the case even if Unsteady or Steady mode failed, but it should be false if the computations
    ''' were completely halted.
    ''' </summary>
    ''' <returns></returns>
    Public Function HasBeenRun() As Boolean
        ' Missing files count as not run. Otherwise only the existence of the /Results group is
        ' tested, not the Solution attribute that ComputeCompleted checks.
        If Not Me.SourceFileExists Then
            Return False
        Else
            Using hr As New H5Assist.VB.H5Reader(Me.SourceFilename)
                Return hr.ExistsAsGroup("/Results")
            End Using
        End If
    End Function
    ''' <summary>
    ''' Parses the plan's base time step attribute: a number followed by a SEC or MIN suffix.
    ''' Example: 30SEC gives 30 and 2MIN gives 120. A missing attribute, another suffix or an
    ''' unparsable number returns Nothing, which as a Single is 0.
    ''' </summary>
    Public Function GetBaseComputationTimestepSeconds() As Single
        Using hr As New H5Reader(SourceFilename)
            Dim s As String = ""
            If hr.TryReadAttributeScalar("/Plan Data/Plan Information", "Computation Time Step Base", s) Then
                Dim multiplier As Single = 0
                Dim unit As String = ""
                If s.Substring(s.Length - 3) = "SEC" Then
                    unit = s.Substring(0, s.Length - 3)
                    multiplier = 1 '1 second * 1
                ElseIf s.Substring(s.Length - 3) = "MIN" Then
                    unit = s.Substring(0, s.Length - 3)
                    multiplier = 60 '1 minute * 60 s/m
                Else
                    Return Nothing
                End If
                Dim val As Single
                If Not Single.TryParse(unit, val) Then
                    Return Nothing
                End If
                Return val * multiplier
            End If
            Return Nothing
        End Using
    End Function
    ''' <summary>
    ''' Kind of a hack, but it uses the easy to read attributes of /Results/[UNSTEADY][STEADY] Summary/Run Time Window
    ''' </summary>
    ''' <returns></returns>
    Public Function GetBestAvailableComputeTimestamp() As DateTime
        ' Uses the end of the summary Run Time Window as the compute time and falls back to the
        ' file's date whenever that cannot be read. Quasi-unsteady and unknown results always get
        ' the file date.
        If Not Me.SourceFileExists Then
            Return DateTime.MinValue
        End If
        Dim allAttributes As Dictionary(Of String, Object) = Nothing
        Using hr As New H5Assist.VB.H5Reader(Me.SourceFilename)
            If Me.UnsteadyHydraulics Then
                allAttributes = hr.ReadAllAttributes("Results/Unsteady/Summary/")
            ElseIf Me.SteadyHydraulics Then
                allAttributes = hr.ReadAllAttributes("Results/Steady/Summary/")
            End If
        End Using
        If allAttributes Is Nothing Then
            Return Me.SourceFileDate
        End If
        Dim value As Object = Nothing
        If allAttributes.TryGetValue("Run Time Window", value) Then
            Dim valueS As String = TryCast(value, String)
            If String.IsNullOrEmpty(valueS) Then
                Return Me.SourceFileDate
            End If
            ' Example: a window of A to B splits into two parts, and B is parsed as the end. A
            ' value without exactly one separator falls back to the file date.
            Dim parts = valueS.Split(New String() {" to "}, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length <> 2 Then
                Return Me.SourceFileDate
            End If
            Dim endDate As DateTime
            If DateTime.TryParse(parts(1), endDate) Then
                Return endDate
            End If
        End If
        Return Me.SourceFileDate
    End Function
    ''' <summary>
    ''' These three readers pick the steady or unsteady profile dataset for the same column and
    ''' route through the post-processor cache; quasi-unsteady results use the unsteady path.
    ''' </summary>
    Public Sub ReadWSEL1DTimeSeries(col As Integer, ByRef values() As Single, Optional showProgressBar As Boolean = False)
        If SteadyHydraulics Then
            ReadUnsteadyTimeSeries(RASResults.sSteadyProfileXSWaterSurface, col, values, showProgressBar)
        Else
            ReadUnsteadyTimeSeries(RASResults.sUnsteadyProfileXSWaterSurface, col, values, showProgressBar)
        End If
    End Sub
    Public Sub ReadWSELSATimeSeries(col As Integer, ByRef values() As Single, Optional showProgressBar As Boolean = False)
        If SteadyHydraulics Then
            ReadUnsteadyTimeSeries(RASResults.sSteadyProfileSAWaterSurface, col, values, showProgressBar)
        Else
            ReadUnsteadyTimeSeries(RASResults.sUnsteadyProfileSAWaterSurface, col, values, showProgressBar)
        End If
    End Sub
    Public Sub ReadFlow1DTimeSeries(col As Integer, ByRef values() As Single, Optional showProgressBar As Boolean = False)
        If SteadyHydraulics Then
            ReadUnsteadyTimeSeries(RASResults.sSteadyProfileXSFlow, col, values, showProgressBar)
        Else
            ReadUnsteadyTimeSeries(RASResults.sUnsteadyProfileXSFlow, col, values, showProgressBar)
        End If
    End Sub
    ''' <summary>
    ''' Reads one column from the post-processor file, which acts as a cache. If the dataset is not
    ''' there yet, the post-processor computes that dataset and the column is read again; if it is
    ''' still absent, values is left as passed in. The result has one row per output time and a
    ''' single column.
    ''' </summary>
    Public Sub ReadUnsteadyTimeSeries(datasetName As String, col As Integer, ByRef values(,) As Single, Optional showProgressBar As Boolean = False)
        Dim pp As PostProcessor = GetPostProcessor()
        pp.EnsurePostProcessPopup()
        Dim alreadyCached As Boolean = False
        If System.IO.File.Exists(pp.Filename) Then
            Using hr As New H5Reader(pp.Filename)
                If hr.ExistsAsDataset(datasetName) Then
                    hr.ReadColumn(datasetName, col, values)
                    alreadyCached = True
                Else
                    alreadyCached = False
                End If
            End Using
        End If
        If Not alreadyCached Then
            pp.PostProcessWithVerticalChunking(datasetName, False, Nothing)
            Using hr As New H5Reader(pp.Filename)
                If hr.ExistsAsDataset(datasetName) Then
                    hr.ReadColumn(datasetName, col, values)
                End If
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Flattens the single-column result into a one-dimensional array; when nothing could be read,
    ''' values keeps whatever the caller passed.
    ''' </summary>
    Public Sub ReadUnsteadyTimeSeries(datasetName As String, col As Integer, ByRef values() As Single, Optional showProgressBar As Boolean = True)
        Dim val2D(,) As Single = Nothing
        ReadUnsteadyTimeSeries(datasetName, col, val2D, showProgressBar)
        If val2D Is Nothing Then Return
        ReDim values(val2D.GetLength(0) - 1)
        For i As Integer = 0 To values.Length - 1
            values(i) = val2D(i, 0)
        Next
    End Sub
    ''' <summary>
    ''' Multi-column form of the cached read: the same cache check and on-demand post-processing,
    ''' with the listed columns read together.
    ''' </summary>
    Public Sub ReadUnsteadyTimeSeries(datasetName As String, cols As List(Of Integer), ByRef values(,) As Single)
        Dim pp As PostProcessor = GetPostProcessor()
        pp.EnsurePostProcessPopup()
        Dim alreadyCached As Boolean = False
        If System.IO.File.Exists(pp.Filename) Then
            Using hr As New H5Reader(pp.Filename)
                If hr.ExistsAsDataset(datasetName) Then
                    hr.ReadColumns(datasetName, cols, values)
                    alreadyCached = True
                Else
                    alreadyCached = False
                End If
            End Using
        End If
        If Not alreadyCached Then
            pp.PostProcessWithVerticalChunking(datasetName, False, Nothing)
            Using hr As New H5Reader(pp.Filename)
                If hr.ExistsAsDataset(datasetName) Then
                    hr.ReadColumns(datasetName, cols, values)
                End If
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Face velocity for one face of one 2D mesh. The dataset path comes from the geometry's 2D
    ''' flow area for that mesh index, and the face index is the column.
    ''' </summary>
    Public Function ReadFaceVelocityTimeSeries(meshIdx As Integer, faceIdx As Integer) As Single()
        Dim ds As String = Geometry.D2FlowArea.GetFaceVelocityDatasetName(meshIdx)
        Dim velToFace() As Single = Nothing
        ReadUnsteadyTimeSeries(ds, faceIdx, velToFace, False)
        Return velToFace
    End Function
    Public Function ReadFaceVelocityTimeSeries(meshIdx As Integer, cols As List(Of Integer)) As Single(,)
        Dim ds As String = Geometry.D2FlowArea.GetFaceVelocityDatasetName(meshIdx)
        Dim velToFaces(,) As Single = Nothing
        ReadUnsteadyTimeSeries(ds, cols, velToFaces)
        Return velToFaces
    End Function
    ''' <summary>
    ''' Water-surface series for one cell of a mesh. The dataset is found by the mesh's feature
    ''' name, and the cell index is the column in the time-series dataset.
    ''' </summary>
    Public Function ReadCellWaterSurfaceTimeSeries(meshIdx As Integer, cellIdx As Integer) As Single()
        Dim ds As String = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(Geometry.D2FlowArea.GetFeatureName(meshIdx))
        Dim wse() As Single = Nothing
        ReadUnsteadyTimeSeries(ds, cellIdx, wse, False)
        Return wse
    End Function
    Public Function ReadCellWaterSurfaceTimeSeries(meshIdx As Integer, cols As List(Of Integer)) As Single(,)
        Dim ds As String = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(Geometry.D2FlowArea.GetFeatureName(meshIdx))
        Dim wse(,) As Single = Nothing
        ReadUnsteadyTimeSeries(ds, cols, wse)
        Return wse
    End Function
    ''' <summary>
    ''' Lists the unsteady time-series cross-section datasets shaped as one row per profile and one
    ''' column per cross section. Example: with 25 profiles and 40 cross sections, a 25 by 40 Flow
    ''' dataset is listed and a 25 by 1 dataset is not. Steady and other results give an empty list.
    ''' </summary>
    Public Function XSOutputVariables() As List(Of String)
        Dim l As New List(Of String)
        Dim xsCount As Integer = Geometry.XS.FeatureCount()
        Dim profileCount As Integer = Me.ProfileNames.Count()
        Using hr As New H5Reader(Me.SourceFilename)
            If Me.SteadyHydraulics Then
                'Steady doesn't have snapshot outputs
            ElseIf Me.UnsteadyHydraulics Then
                Dim xsTSPath As String = RASResults.sUnsteadyProfileGroup & "/Cross Sections/"
                For Each ds As String In hr.GetDatasetNames(xsTSPath)
                    ' Path.Combine just appends the name here because the group path already ends
                    ' with a slash.
                    ds = IO.Path.Combine(xsTSPath, ds)
                    Dim dims As Long() = hr.GetDatasetDimensions(ds)
                    If dims IsNot Nothing AndAlso dims.Length = 2 AndAlso dims(0) = profileCount AndAlso dims(1) = xsCount Then
                        l.Add(ds)
                    End If
                Next
            End If
        End Using
        Return l
    End Function
    ''' <summary>
    ''' Integer.MaxValue and Integer.MinValue stand for the Max and Min profiles (see ProfileIndex)
    ''' and read row 0 of the unsteady summary datasets. Other indices read the profile row for the
    ''' compute method, and NaN is returned when no method applies.
    ''' </summary>
    Public Function ReadXS_WSEL(xsID As Integer, profileIdx As Integer) As Single
        If profileIdx = Integer.MaxValue Then
            Return Read(RASResults.sUnsteadySummaryXSMaxWaterSurface, 0, xsID)
        ElseIf profileIdx = Integer.MinValue Then
            Return Read(RASResults.sUnsteadySummaryXSMinWaterSurface, 0, xsID)
        ElseIf SteadyHydraulics Then
            Return Read(RASResults.sSteadyProfileXSWaterSurface, profileIdx, xsID)
        ElseIf UnsteadyHydraulics Then
            Return Read(RASResults.sUnsteadyProfileXSWaterSurface, profileIdx, xsID)
        ElseIf QuasiUnsteadyHydraulics Then
            Return Read(RasMapperLib.Names.ResultsDatasets.Quasi.CrossSections.GetWSELDataset(), profileIdx, xsID)
        Else
            Return Single.NaN
        End If
    End Function
    ''' <summary>
    ''' Opens the file on each call and returns NaN for a missing file, a missing dataset or any
    ''' read error, so callers can treat NaN as no value.
    ''' </summary>
    Private Function Read(dsetName As String, row As Integer, col As Integer) As Single
        If Not IO.File.Exists(Me.SourceFilename) Then Return Single.NaN
        Dim values(,) As Single = Nothing
        Try
            Using hr As New H5Reader(Me.SourceFilename)
                If hr.ExistsAsDataset(dsetName) Then
                    hr.ReadRow(dsetName, row, values)
                    Return values(0, col)
                Else
                    Return Single.NaN
                End If
            End Using
        Catch ex As Exception
            Return Single.NaN
        End Try
    End Function

    ''' <summary>
    ''' Merges water-surface bounds from cross sections, storage areas and every 2D mesh. Each part
    ''' prefers the min and max attributes of its unsteady time-series dataset and otherwise scans
    ''' row 0 of the summary max and min datasets, ignoring NaN. Returns True only when at least one
    ''' minimum and one maximum were found; min and max are written even on failure.
    ''' </summary>
    Public Function TryGetGlobalMinMaxWSEL(ByRef min As Double, ByRef max As Double) As Boolean
        ' Fast path: if the file is missing, don't even try to read stuff.
        If Not IO.File.Exists(Me.SourceFilename) Then Return False
        Dim rg As RASGeometry = Me.Geometry
        If rg Is Nothing Then Return False
        Dim wroteMin As Boolean = False
        Dim wroteMax As Boolean = False
        Dim xs As RASXS = rg.XS
        Dim sa As RASStorageArea = rg.StorageArea
        Dim d2 As RASD2FlowArea = rg.D2FlowArea
        ' Starting at the opposite extremes lets the first real value replace them;
        ' Double.MinValue is the most negative Double, not the smallest positive one.
        Dim minV As Double = Double.MaxValue
        Dim maxV As Double = Double.MinValue
        Using hr As New H5Reader(SourceFilename)
            If xs IsNot Nothing Then
                Dim xsMaxDataset As String = sUnsteadyProfileXSWaterSurface
                ' Both attributes must exist before they are used. If both exist but one reads as
                ' NaN, that bound is simply not taken, and the summary datasets are not consulted
                ' for this part.
                Dim hasMaxMinAttrs As Boolean = hr.ExistsAsAttribute(xsMaxDataset, MaximumCrossSectionWSAttribute) AndAlso
                hr.ExistsAsAttribute(xsMaxDataset, MinimumCrossSectionWSAttribute)
                If hasMaxMinAttrs Then
                    Dim minVal As Single = hr.TryReadSingleAttributeScalar(xsMaxDataset, MinimumCrossSectionWSAttribute, Single.NaN)
                    Dim maxVal As Single = hr.TryReadSingleAttributeScalar(xsMaxDataset, MaximumCrossSectionWSAttribute, Single.NaN)
                    If Not Double.IsNaN(minVal) Then
                        minV = Math.Min(minV, minVal)
                        wroteMin = True
                    End If
                    If Not Double.IsNaN(maxVal) Then
                        maxV = Math.Max(maxV, maxVal)
                        wroteMax = True
                    End If
                Else
                    'If we can't get it from the attributes - try the summary datasets.
                    Dim xsSumMax As String = sUnsteadySummaryXSMaxWaterSurface
                    Dim xsSumMaxProfile As Integer = 0
                    If hr.ExistsAsDataset(xsSumMax) Then
                        Dim c As Single(,) = Nothing
                        hr.ReadRow(xsSumMax, xsSumMaxProfile, c)
                        For i As Integer = 0 To c.GetLength(1) - 1
                            If Not Double.IsNaN(c(0, i)) Then
                                maxV = Math.Max(maxV, c(0, i))
                                wroteMax = True
                            End If
                        Next
                    End If
                    Dim xsSumMin As String = sUnsteadySummaryXSMinWaterSurface
                    Dim xsSumMinProfile As Integer = 0
                    If hr.ExistsAsDataset(xsSumMin) Then
                        Dim c As Single(,) = Nothing
                        hr.ReadRow(xsSumMin, xsSumMinProfile, c)
                        For i As Integer = 0 To c.GetLength(1) - 1
                            If Not Double.IsNaN(c(0, i)) Then
                                minV = Math.Min(minV, c(0, i))
                                wroteMin = True
                            End If
                        Next
                    End If
                End If
            End If
            ' Storage areas repeat the cross-section logic with their own time-series and summary
            ' datasets but the same attribute names.
            If sa IsNot Nothing Then
                Dim xsMaxDataset As String = sUnsteadyProfileSAWaterSurface
                Dim hasMaxMinAttrs As Boolean = hr.ExistsAsAttribute(xsMaxDataset, MaximumCrossSectionWSAttribute) AndAlso
                hr.ExistsAsAttribute(xsMaxDataset, MinimumCrossSectionWSAttribute)
                If hasMaxMinAttrs Then
                    Dim minVal As Single = hr.TryReadSingleAttributeScalar(xsMaxDataset, MinimumCrossSectionWSAttribute, Single.NaN)
                    Dim maxVal As Single = hr.TryReadSingleAttributeScalar(xsMaxDataset, MaximumCrossSectionWSAttribute, Single.NaN)
                    If Not Double.IsNaN(minVal) Then
                        minV = Math.Min(minV, minVal)
                        wroteMin = True
                    End If
                    If Not Double.IsNaN(maxVal) Then
                        maxV = Math.Max(maxV, maxVal)
                        wroteMax = True
                    End If
                Else
                    'If we can't get it from the attributes - try the summary datasets.
                    Dim xsSumMax As String = sUnsteadySummarySAMaxWaterSurface
                    Dim xsSumMaxProfile As Integer = 0
                    If hr.ExistsAsDataset(xsSumMax) Then
                        Dim c As Single(,) = Nothing
                        hr.ReadRow(xsSumMax, xsSumMaxProfile, c)
                        For i As Integer = 0 To c.GetLength(1) - 1
                            If Not Double.IsNaN(c(0, i)) Then
                                maxV = Math.Max(maxV, c(0, i))
                                wroteMax = True
                            End If
                        Next
                    End If
                    Dim xsSumMin As String = sUnsteadySummarySAMinWaterSurface
                    Dim xsSumMinProfile As Integer = 0
                    If hr.ExistsAsDataset(xsSumMin) Then
                        Dim c As Single(,) = Nothing
                        hr.ReadRow(xsSumMin, xsSumMinProfile, c)
                        For i As Integer = 0 To c.GetLength(1) - 1
                            If Not Double.IsNaN(c(0, i)) Then
                                minV = Math.Min(minV, c(0, i))
                                wroteMin = True
                            End If
                        Next
                    End If
                End If
            End If

            If d2 IsNot Nothing Then
                ' Example: with three meshes where the second lacks attributes, the first and
                ' third contribute attribute bounds, and then the fallback scans the summaries of
                ' all three.
                Dim meshCount As Integer = d2.FeatureCount()
                If meshCount = 0 Then
                    ' No meshes, nothing to read.
                Else
                    'Try to get bounds from each mesh from the attributes.
                    Dim read2DAttributes As Boolean = False
                    Dim written2D As Boolean = False
                    Dim missing2DAttributes As Boolean = False
                    For index As Integer = 0 To meshCount - 1
                        Dim meshMaxDataset As String = "Results/Unsteady/Output/Output Blocks/Base Output//Unsteady Time Series/2D Flow Areas/" & d2.GetFeatureName(index) & RASResults.sWaterSurface
                        Dim hasMaxMinAttrs As Boolean = hr.ExistsAsAttribute(meshMaxDataset, MaximumCrossSectionWSAttribute) AndAlso
                        hr.ExistsAsAttribute(meshMaxDataset, MinimumCrossSectionWSAttribute)
                        ' A mesh that lacks either attribute is skipped here and is read through
                        ' the summary fallback.
                        If Not hasMaxMinAttrs Then
                            missing2DAttributes = True
                            Continue For
                        End If
                        Dim minVal As Single = hr.TryReadSingleAttributeScalar(meshMaxDataset, MinimumCrossSectionWSAttribute, Single.NaN)
                        Dim maxVal As Single = hr.TryReadSingleAttributeScalar(meshMaxDataset, MaximumCrossSectionWSAttribute, Single.NaN)
                        If Not Double.IsNaN(minVal) Then
                            minV = Math.Min(minV, minVal)
                            wroteMin = True
                            read2DAttributes = True
                        End If
                        If Not Double.IsNaN(maxVal) Then
                            maxV = Math.Max(maxV, maxVal)
                            wroteMax = True
                            written2D = True
                        End If
                    Next
                    ' The fallback runs when any mesh lacked the attributes, or no mesh attribute
                    ' gave a minimum, or none gave a maximum. It scans every mesh again. Because
                    ' only Min and Max are taken, this cannot loosen the bounds.
                    If missing2DAttributes OrElse Not read2DAttributes OrElse Not written2D Then
                        'If we can't get it from the attributes - try the summary datasets.
                        Dim meshNames As New List(Of String)
                        For index As Integer = 0 To meshCount - 1
                            meshNames.Add(d2.GetFeatureName(index))
                        Next
                        Dim xsSumMaxProfile As Integer = 0
                        For Each xsSumMaxDataset As String In RasMapperLib.Names.ResultsDatasets.Unsteady.SummaryOutput.FlowAreas.MaxWaterSurface.Name(meshNames)
                            If hr.ExistsAsDataset(xsSumMaxDataset) Then
                                Dim c As Single(,) = Nothing
                                hr.ReadRow(xsSumMaxDataset, xsSumMaxProfile, c)
                                For i As Integer = 0 To c.GetLength(1) - 1
                                    If Not Double.IsNaN(c(0, i)) Then
                                        maxV = Math.Max(maxV, c(0, i))
                                        wroteMax = True
                                    End If
                                Next
                            End If
                        Next
                        Dim xsSumMinProfile As Integer = 0
                        For Each xsSumMinDataset As String In RasMapperLib.Names.ResultsDatasets.Unsteady.SummaryOutput.FlowAreas.MinWaterSurface.Name(meshNames)
                            If hr.ExistsAsDataset(xsSumMinDataset) Then
                                Dim c As Single(,) = Nothing
                                hr.ReadRow(xsSumMinDataset, xsSumMinProfile, c)
                                For i As Integer = 0 To c.GetLength(1) - 1
                                    If Not Double.IsNaN(c(0, i)) Then
                                        minV = Math.Min(minV, c(0, i))
                                        wroteMin = True
                                    End If
                                Next
                            End If
                        Next
                    End If
                End If
            End If
        End Using
        min = minV
        max = maxV
        ' Equivalent to wroteMin AndAlso wroteMax.
        Return Not (Not wroteMin OrElse Not wroteMax)
    End Function

    ''' <summary>
    ''' These helpers treat -9999 as the no-data marker, change arrays in place and ignore a Nothing
    ''' array. This one raises each data value to at least val. Example: {0.05, -9999, 2} with 0.1
    ''' becomes {0.1, -9999, 2}.
    ''' </summary>
    Private Shared Sub CapMinimumDataValuesTo(values() As Single, val As Single)
        If values Is Nothing Then Return
        For i As Integer = 0 To values.Length - 1
            If values(i) <> -9999 Then
                values(i) = Math.Max(values(i), val)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Sets every data value to val and keeps the no-data entries. Example: {3, -9999} with 1
    ''' becomes {1, -9999}.
    ''' </summary>
    Private Shared Sub ReplaceDataValuesWith(values() As Single, val As Single)
        If values Is Nothing Then Return
        For i As Integer = 0 To values.Length - 1
            If values(i) <> -9999 Then
                values(i) = val
            End If
        Next
    End Sub
    ''' <summary>
    ''' Fills only the no-data entries with val, the inverse of ReplaceDataValuesWith.
    ''' </summary>
    Private Shared Sub ReplaceNoDataWithValue(values() As Single, val As Single)
        If values Is Nothing Then Return
        For i As Integer = 0 To values.Length - 1
            If values(i) = -9999 Then
                values(i) = val
            End If
        Next
    End Sub
    ''' <summary>
    ''' Applies the no-data fill to each point's series in a jagged array.
    ''' </summary>
    Private Shared Sub ConditionalReplaceWithValue(timeSeriesValues As Single()(), val As Single)
        For i As Integer = 0 To timeSeriesValues.Length - 1
            ReplaceNoDataWithValue(timeSeriesValues(i), val)
        Next
    End Sub
    ''' <summary>
    ''' Fills no-data entries with the terrain value at the same index, or with fallBackValue where
    ''' the terrain is no-data too; terrain must be at least as long as values.
    ''' </summary>
    Private Shared Sub ReplaceNoDataWithTerrain(values() As Single, terrain() As Single, Optional fallBackValue As Single = 0)
        If values Is Nothing Then Return
        For i As Integer = 0 To values.Length - 1
            If values(i) = -9999 Then
                If terrain(i) = -9999 Then
                    values(i) = fallBackValue
                Else
                    values(i) = terrain(i)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' ComputeSwitch uses this only for elevation maps; every other map type fills no-data with a
    ''' number.
    ''' </summary>
    Private Shared Sub ReplaceNoDataWithNaN(values() As Single)
        If values Is Nothing Then Return
        For i As Integer = 0 To values.Length - 1
            If values(i) = -9999 Then
                values(i) = Single.NaN
            End If
        Next
    End Sub
    ''' <summary>
    ''' Index i selects a point: every no-data time step in point i's series gets that point's
    ''' terrain elevation, so terrain needs one entry per series.
    ''' </summary>
    Private Shared Sub ConditionalReplaceWithTerrain(timeSeriesValues As Single()(), terrain() As Single)
        For i As Integer = 0 To timeSeriesValues.Length - 1
            ReplaceNoDataWithValue(timeSeriesValues(i), terrain(i))
        Next
    End Sub

    ''' <summary>
    ''' Returns a bool that is True when successful.
    ''' Values gets overwritten with the computed values - existing values are cleared.
    ''' </summary>
    ''' <param name="map"></param>
    ''' <param name="mps"></param>
    ''' <param name="profile"></param>
    ''' <param name="terrain"></param>
    ''' <param name="cache"></param>
    ''' <param name="values"></param>
    ''' <returns></returns>
    Public Function ComputeSwitch(map As RASResultsMap, mps As RASGeometryMapPoints, profile As Integer, terrain() As Single, cache As H5Assist.Caching.VB.CacheCollection, ByRef values() As Single, Optional convertToGraphableData As Boolean = False) As Boolean
        ' Dispatches on the map's type to a renderer that fills values for every map point at the
        ' given profile; with convertToGraphableData set, no-data results are replaced afterwards.
        ' Returns False only for an unsupported type that is not a generic 2D map type.
        Dim mapType As Mapping.MapTypes = map.MapType
        Dim depthThreshold As Double = map.DepthThreshold
        Dim useHours As Boolean = map.UseHours
        Dim StartingTime As Double = map.ArrivalStartingSimulationTime
        Dim ArrivalAsDelta As Boolean = map.ArrivalAsDelta
        ' HDF5 logging is switched off for the reads below and is not switched back on here.
        H5Assist.VB.H5Reader.SetLogging(False)
        ' A new cache is local to this call because the parameter is passed by value; the caller's
        ' Nothing stays Nothing.
        If cache Is Nothing Then
            cache = New H5Assist.Caching.VB.CacheCollection
        End If
        Dim runTimer As Stopwatch = Stopwatch.StartNew
        Select Case mapType
            Case Mapping.MapTypes.Elevation
                Render.WaterSurfaceRenderer.Compute(Me, profile, mps, values, terrain, cache)
                If convertToGraphableData Then
                    ReplaceNoDataWithNaN(values)
                End If
            Case Mapping.MapTypes.Depth
                Render.DepthRenderer.Compute(Me, profile, mps, terrain, values, cache, False, 0)
                If convertToGraphableData Then
                    ReplaceNoDataWithValue(values, 0)
                End If
            Case Mapping.MapTypes.LaplacianU
                Render.LaplaceRenderer.Compute(Me, profile, mps, terrain, values, True, cache)
                If convertToGraphableData Then
                    ReplaceNoDataWithValue(values, 0)
                End If
            Case Mapping.MapTypes.LaplacianV
                Render.LaplaceRenderer.Compute(Me, profile, mps, terrain, values, False, cache)
                If convertToGraphableData Then
                    ReplaceNoDataWithValue(values, 0)
                End If
            Case Mapping.MapTypes.CellWet
                ' CellWet computes depth with the threshold option on, then lifts every data value
                ' to at least the threshold. Example: a threshold of 0.1 turns a depth of 0.03
                ' into 0.1 and leaves no-data cells alone.
                Render.DepthRenderer.Compute(Me, profile, mps, terrain, values, cache, True, CSng(depthThreshold))
                CapMinimumDataValuesTo(values, CSng(depthThreshold))
                If convertToGraphableData Then
                    ReplaceNoDataWithValue(values, 0)
                End If
            Case Mapping.MapTypes.Velocity
                Render.VelocityRenderer.Compute(Me, profile, mps, terrain, Nothing, Nothing, values, cache, Nothing)
                If convertToGraphableData Then
                    ReplaceNoDataWithValue(values, 0)
                End If
            Case Mapping.MapTypes.DepthTimesVelocity
                Render.DVRenderer.Compute(Me, profile, mps, terrain, values, cache)
                If convertToGraphableData Then
                    ReplaceNoDataWithValue(values, 0)
                End If
            Case Mapping.MapTypes.DepthTimesVelocitySquared
                Render.DVSqRenderer.Compute(Me, profile, mps, terrain, values, cache)
                If convertToGraphableData Then
                    ReplaceNoDataWithValue(values, 0)
                End If
            Case Mapping.MapTypes.ArrivalTime
                ' Arrival and maximum-arrival maps fill no-data with the span from StartingTime to
                ' the last profile's simulation time, multiplied by 24 when hours are selected,
                ' rather than with 0. Example: last time 5 and start 2 give 3, or 72 with hours.
                ' Only the arrival case passes ArrivalAsDelta.
                Render.ArrivalTimeRenderer.ComputeArrivalTime(Me, mps, terrain, CSng(depthThreshold), useHours, ArrivalAsDelta, StartingTime, values, cache)
                Dim maxTimeSecs As Single = CSng(ProfileSimulationTimes.Last)
                Dim StartingTimeSecs As Single = CSng(StartingTime)
                Dim val As Single = maxTimeSecs - StartingTimeSecs
                If useHours Then
                    val = val * 24
                End If
                If convertToGraphableData Then
                    ReplaceNoDataWithValue(values, val)
                End If
            Case Mapping.MapTypes.ArrivalTimeMax
                Render.ArrivalTimeRenderer.ComputeArrivalTimeMax(Me, mps, terrain, CSng(depthThreshold), useHours, StartingTime, values, cache)
                Dim maxTimeSecs2 As Single = CSng(ProfileSimulationTimes.Last)
                Dim StartingTimeSecs2 As Single = CSng(StartingTime)
                Dim val As Single = maxTimeSecs2 - StartingTimeSecs2
                If useHours Then
                    val = val * 24
                End If
                If convertToGraphableData Then
                    ReplaceNoDataWithValue(values, val)
                End If
            Case Mapping.MapTypes.Recession
                Render.ArrivalTimeRenderer.ComputeRecessionGrid(Me, mps, terrain, CSng(depthThreshold), useHours, ArrivalAsDelta, values, cache)
                If convertToGraphableData Then
                    ReplaceNoDataWithValue(values, 0)
                End If
            Case Mapping.MapTypes.Duration
                Render.ArrivalTimeRenderer.ComputeDurationGrid(Me, mps, terrain, CSng(depthThreshold), useHours, StartingTime, values, cache)
                If convertToGraphableData Then
                    ReplaceNoDataWithValue(values, 0)
                End If
            Case Mapping.MapTypes.Flow
                Render.FlowRenderer.Compute(Me, profile, mps, terrain, values, cache)
                If convertToGraphableData Then
                    ReplaceNoDataWithValue(values, 0)
                End If
            Case Mapping.MapTypes.Courant
                Render.CourantRenderer.Compute(Me, profile, mps, terrain, values, cache)
                If convertToGraphableData Then
                    ReplaceNoDataWithValue(values, 0)
                End If
            Case Mapping.MapTypes.Froude
                Render.DepthAndVelocityRenderer.Compute(Me, profile, mps, terrain, values, Render.DepthVelocityMethod.Froude, cache)
                If convertToGraphableData Then
                    ReplaceNoDataWithValue(values, 0)
                End If
            Case Mapping.MapTypes.EnergyDepth
                Render.DepthAndVelocityRenderer.Compute(Me, profile, mps, terrain, values, Render.DepthVelocityMethod.EnergyDepth, cache)
                If convertToGraphableData Then
                    ReplaceNoDataWithValue(values, 0)
                End If
            Case Mapping.MapTypes.EnergyElevation
                Render.DepthAndVelocityRenderer.Compute(Me, profile, mps, terrain, values, Render.DepthVelocityMethod.EnergyElevation, cache)
                If convertToGraphableData Then
                    ReplaceNoDataWithValue(values, 0)
                End If
            Case Mapping.MapTypes.ResidenceTime
                Render.CourantRenderer.ComputeResidenceTime(Me, profile, mps, terrain, values, cache)
                If convertToGraphableData Then
                    ReplaceNoDataWithValue(values, 0)
                End If
            Case Mapping.MapTypes.ShearStress
                Render.ShearRenderer.Compute(Me, profile, mps, terrain, values, cache)
                If convertToGraphableData Then
                    ReplaceNoDataWithValue(values, 0)
                End If
            Case Mapping.MapTypes.StreamPower
                Render.StreamPowerRenderer.Compute(Me, profile, mps, terrain, values, cache)
                If convertToGraphableData Then
                    ReplaceNoDataWithValue(values, 0)
                End If
            Case Mapping.MapTypes.VelocityRange
                Render.VelocityMC.Compute(Me, profile, mps, terrain, values, cache)
                If convertToGraphableData Then
                    ReplaceNoDataWithValue(values, 0)
                End If
            Case Mapping.MapTypes.FractionInundated
                Render.FractionInundatedRenderer.Compute(Me, mps, terrain, StartingTime, CSng(depthThreshold), values, cache)
                If convertToGraphableData Then
                    ReplaceNoDataWithValue(values, 0)
                End If
            Case Mapping.MapTypes.DepthRange
                Render.DepthMC.ComputeDepthRange(Me, profile, mps, terrain, values, cache)
                If convertToGraphableData Then
                    ReplaceNoDataWithValue(values, 0)
                End If
            ' ArrivalRange computes nothing and still returns True, leaving values as they were.
            Case Mapping.MapTypes.ArrivalRange
            Case Else
                ' Generic 2D map types render their HDF5 dataset through the auxiliary renderer,
                ' which receives the map itself rather than this results object.
                If TypeOf mapType Is Mapping.Generic2DMapType Then
                    Dim genMap As Mapping.Generic2DMapType = DirectCast(mapType, Mapping.Generic2DMapType)
                    Render.AuxillaryRenderer.Compute(map, genMap.HDF5Dataset, profile, mps, terrain, values, Nothing, Nothing, cache)
                    If convertToGraphableData Then
                        ReplaceNoDataWithValue(values, 0)
                    End If
                Else
                    Return False
                End If
        End Select
        runTimer.Stop()
        Return True
    End Function
    ''' <summary>
    ''' Builds one array per map point with one value per output time. Elevation, depth, velocity
    ''' and Courant have dedicated time-series renderers; depth times velocity, its squared form and
    ''' flow are not supported and return False.
    ''' </summary>
    Public Function ComputeSwitchTimeSeries(map As RASResultsMap, mps As RASGeometryMapPoints, terrain() As Single, cache As H5Assist.Caching.VB.CacheCollection, ByRef pointTimeSeries()() As Single, convertToGraphableData As Boolean, Optional UsePopupProgressIfComputeNeeded As Boolean = False) As Boolean
        H5Assist.VB.H5Reader.SetLogging(False)

        Dim mapType As Mapping.MapTypes = map.MapType
        Select Case mapType
            Case Mapping.MapTypes.Elevation
                Render.WaterSurfaceTimeSeries.Compute(Me, mps, pointTimeSeries, cache, terrain)
                ' Elevation no-data steps become the point's terrain elevation, and only when
                ' terrain values are supplied; the other types fill with 0.
                If convertToGraphableData AndAlso Not terrain.IsNullOrEmpty Then
                    ConditionalReplaceWithTerrain(pointTimeSeries, terrain)
                End If
            Case Mapping.MapTypes.Depth
                Render.DepthTimeSeries.Compute(Me, mps, terrain, pointTimeSeries, cache)
                If convertToGraphableData Then
                    ConditionalReplaceWithValue(pointTimeSeries, 0)
                End If
            Case Mapping.MapTypes.Velocity
                Render.VelocityTimeSeries.Compute(Me, mps, terrain, pointTimeSeries, Nothing, Nothing, cache, Nothing)
                If convertToGraphableData Then
                    ConditionalReplaceWithValue(pointTimeSeries, 0)
                End If
            Case Mapping.MapTypes.Courant
                Render.CourantTimeSeries.Compute(Me, mps, terrain, pointTimeSeries, cache)
                If convertToGraphableData Then
                    ConditionalReplaceWithValue(pointTimeSeries, 0)
                End If
            Case Mapping.MapTypes.DepthTimesVelocity
                Return False
            Case Mapping.MapTypes.DepthTimesVelocitySquared
                Return False
            Case Mapping.MapTypes.Flow
                Return False
            Case Else
                ' The time count comes from the map's own output block rather than the base
                ' output, so a generic map on another output block gets its own number of steps.
                Dim maxIdx As Integer = map.OutputBlock.ProfileCount
                ' An exact type comparison: a subclass of Generic2DMapType is rejected here,
                ' although ComputeSwitch, which uses TypeOf, accepts it.
                If mapType.GetType Is GetType(Mapping.Generic2DMapType) Then
                    Dim genMap As Mapping.Generic2DMapType = DirectCast(mapType, Mapping.Generic2DMapType)
                    ' Pre-sizes every point's series, then renders each profile once for all
                    ' points and writes the results into slot profileIdx. Example: 3 points and 10
                    ' profiles give 3 arrays of 10, and profile 4 fills index 4 of each.
                    ReDim pointTimeSeries(mps.InputCount - 1)
                    For d As Integer = 0 To mps.InputCount - 1
                        Dim pp(maxIdx - 1) As Single
                        pointTimeSeries(d) = pp
                    Next
                    Dim auxR As New Render.AuxillaryRenderer(map, genMap.HDF5Dataset, cache)
                    For profileIdx As Integer = 0 To maxIdx - 1

                        Dim values() As Single = Nothing
                        auxR.ComputeVariable(profileIdx, mps, terrain, values, Nothing, Nothing)
                        For d As Integer = 0 To values.Count - 1
                            pointTimeSeries(d)(profileIdx) = values(d)
                        Next
                    Next
                    If convertToGraphableData Then
                        ConditionalReplaceWithValue(pointTimeSeries, 0)
                    End If
                Else
                    Return False
                End If
        End Select
        Return True
    End Function
#Region "HDF5 Reading Utilities"

    ''' <summary>
    ''' Opens the results file to test for a dataset path; a group with the same name does not
    ''' count.
    ''' </summary>
    Public Function CheckDatasetExists(datasetName As String) As Boolean
        Using hr As New H5Reader(Me.SourceFilename)
            If hr.ExistsAsDataset(datasetName) Then
                Return True
            End If
            Return False
        End Using
    End Function
    ''' <summary>
    ''' A one-dimensional dataset is read whole and each entry is trimmed. A two-dimensional one
    ''' contributes only its first row, one name per column. Any other rank leaves col unchanged.
    ''' </summary>
    Private Shared Sub H5ReadStringColumn(hr As H5Assist.VB.H5Reader, ds As String, ByRef col() As String)
        Dim numDims As Integer = hr.GetDatasetNDims(ds)
        If numDims = 1 Then
            ReDim col(0)
            hr.ReadDataset(ds, col)
            For i As Integer = 0 To col.Count - 1
                col(i) = col(i).Trim
            Next
        ElseIf numDims = 2 Then
            Dim values(0, 0) As String
            hr.ReadDataset(ds, values)
            ReDim col(values.GetUpperBound(1))
            For i As Integer = 0 To values.GetUpperBound(1)
                col(i) = values(0, i).Trim
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns an empty string when neither a dataset nor a group has that path, or when the
    ''' attribute is missing.
    ''' </summary>
    Public Function ReadStringAttribute(groupOrDatasetName As String, attributeName As String) As String
        Using hr As New H5Reader(SourceFilename)
            If hr.ExistsAsDataset(groupOrDatasetName) OrElse hr.ExistsAsGroup(groupOrDatasetName) Then
                If hr.GetAttributeNames(groupOrDatasetName).Contains(attributeName) Then
                    Dim v As String = ""
                    hr.ReadAttributeScalar(Of String)(groupOrDatasetName, attributeName, v)
                    Return v
                End If
            End If
        End Using
        Return ""
    End Function

    ''' <summary>
    ''' The coordinate system is stored as text in the root Projection attribute.
    ''' </summary>
    Public Function GetProjectionString() As String
        Dim groupOrDatasetName As String = "/"
        Dim attributeName As String = "Projection"
        Return ReadStringAttribute(groupOrDatasetName, attributeName)
    End Function
    ''' <summary>
    ''' Returns Nothing when the attribute is empty or the text cannot be turned into a WKT
    ''' projection.
    ''' </summary>
    Public Function GetProjection() As Projection
        Dim projString As String = GetProjectionString()
        If String.IsNullOrEmpty(projString) Then Return Nothing
        Try
            Return New WKTProjection(projString)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Single-precision wrapper over TryGetGlobalMinMaxWSEL. When the global read fails, min and
    ''' max are left untouched. A NaN bound, or min above max, returns False even though min and max
    ''' were already assigned.
    ''' </summary>
    Public Function TryGetMinMaxWS(ByRef min As Single, ByRef max As Single) As Boolean
        ' Fast path: if the file is missing, don't even try to read stuff.
        If Not IO.File.Exists(Me.SourceFilename) Then Return False
        Dim minD As Double = min
        Dim maxD As Double = max
        If TryGetGlobalMinMaxWSEL(minD, maxD) Then
            min = CSng(minD)
            max = CSng(maxD)
            If Single.IsNaN(min) OrElse Single.IsNaN(max) OrElse min > max Then
                Return False
            End If
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Checks only the first 2D flow area's dataset for the given variable in the map's output
    ''' block, and requires both bound attributes.
    ''' </summary>
    Public Function MinMaxDatasetExists(map As RASResultsMap, dset As String) As Boolean
        Dim minAttribute As String = RASResults.MinimumCrossSectionWSAttribute
        Dim maxAttribute As String = RASResults.MaximumCrossSectionWSAttribute
        Dim wholeDsetName As String = map.OutputBlock.Get2DDatasetPath(map.Results.HydraulicComputeMethod, Geometry.D2FlowArea.GetFeatureName(0), dset)
        Dim maxMinExists As Boolean = False
        Using hr As New H5Reader(Me.SourceFilename)
            maxMinExists = hr.ExistsAsDataset(wholeDsetName) AndAlso
            hr.ExistsAsAttribute(wholeDsetName, minAttribute) AndAlso hr.ExistsAsAttribute(wholeDsetName, maxAttribute)
        End Using
        Return maxMinExists
    End Function
    ''' <summary>
    ''' Reads the whole-dataset min and max attributes for the first 2D area only; other meshes are
    ''' not considered. Returns False when the dataset or either attribute is missing, or when the
    ''' values are NaN or inverted.
    ''' </summary>
    Public Function TryGetMinMax(map As RASResultsMap, dset As String, ByRef min As Single, ByRef max As Single) As Boolean
        ' Fast path: if the file is missing, don't even try to read stuff.
        If Not IO.File.Exists(Me.SourceFilename) Then Return False
        Dim minAttribute As String = RASResults.MinimumCrossSectionWSAttribute
        Dim maxAttribute As String = RASResults.MaximumCrossSectionWSAttribute
        'First cell only
        If Me.Geometry Is Nothing Then Return False
        Dim wholeDsetName As String = map.OutputBlock.Get2DDatasetPath(map.Results.HydraulicComputeMethod, Geometry.D2FlowArea.GetFeatureName(0), dset)
        Using hr As New H5Reader(Me.SourceFilename)
            If hr.ExistsAsDataset(wholeDsetName) Then
                Dim attributes As List(Of String) = hr.GetAttributeNames(wholeDsetName)
                If attributes.Contains(minAttribute) AndAlso attributes.Contains(maxAttribute) Then
                    hr.ReadAttributeScalar(Of Single)(wholeDsetName, minAttribute, min)
                    hr.ReadAttributeScalar(Of Single)(wholeDsetName, maxAttribute, max)
                    If Single.IsNaN(min) OrElse Single.IsNaN(max) OrElse min > max Then
                        Return False
                    Else
                        Return True
                    End If
                End If
            End If
        End Using
        Return False
    End Function

    Public Shared Function ComputeCompleted(hdfFilename As String) As Boolean
        If Not IO.File.Exists(hdfFilename) Then
            Return False
        End If
        Using hr As New H5Reader(hdfFilename)
            Return ComputeCompleted(hr)
        End Using
    End Function
    ''' <summary>
    ''' Requires the exact trimmed Solution text, unlike LoadFileStructure, which accepts any text
    ''' containing Finished Successfully. The unsteady summary is checked first, so a file with both
    ''' summaries is judged by the unsteady one, and a file with neither returns False.
    ''' </summary>
    Public Shared Function ComputeCompleted(hr As H5Reader) As Boolean
        If hr.ExistsAsGroup(RASResults.sResultsUnsteadySummary) Then
            Dim attributeNames As List(Of String) = hr.GetAttributeNames(RASResults.sResultsUnsteadySummary)
            Dim solutionI As String = "Solution"
            If Not attributeNames.Contains(solutionI) Then Return False

            Dim result As String = ""
            hr.ReadAttributeScalar(RASResults.sResultsUnsteadySummary, solutionI, result)
            Return result.Trim() = "Unsteady Finished Successfully"
        ElseIf hr.ExistsAsGroup(RASResults.sResultsSteadySummary) Then
            Dim builder As List(Of String) = hr.GetAttributeNames(RASResults.sResultsSteadySummary)
            Dim solutionI As String = "Solution"
            If builder.Contains(solutionI) Then
                Dim results As String = ""
                hr.ReadAttributeScalar(RASResults.sResultsSteadySummary, solutionI, results)
                Return results.Trim() = "Steady Finished Successfully"
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Fills rtfText from the first element of the compute messages dataset, or sets rtfError; the
    ''' other output is left as passed in.
    ''' </summary>
    Public Shared Sub ComputeMessagesRTF(hdfFilename As String, ByRef rtfText As String, ByRef rtfError As String)
        If Not IO.File.Exists(hdfFilename) Then
            rtfError = "Results file: '" & hdfFilename & "' does not exist"
            Return
        Else
            Try
                Using hr As New H5Assist.VB.H5Reader(hdfFilename)
                    Dim h5path As String = "Results/Summary/Compute Messages (rtf)"
                    If hr.ExistsAsDataset(h5path) Then
                        Dim bufs(0) As String
                        hr.ReadDataset(h5path, bufs)
                        rtfText = bufs(0)
                    Else
                        rtfError = "Compute Messages do not exist in the results file: '" & hdfFilename & "'"
                    End If
                End Using
            Catch ex As Exception
                rtfError = "Error loading compute messages from results file: '" & hdfFilename & "'"
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Shortcut routine that will return the plan short id if it can, otherwise returns an empty string
    ''' </summary>
    ''' <param name="hdfFilename"></param>
    ''' <returns></returns>
    Public Shared Function PlanShortID(hdfFilename As String) As String
        ' Checks that the file exists and is valid HDF5 before opening it, then passes the ID
        ' through EnsureFileCharacters; every failure yields an empty string.
        Dim result As String = ""
        Try
            If Not IO.File.Exists(hdfFilename) Then Return result
            If Not H5Assist.VB.H5Reader.IsValid(hdfFilename) Then Return result
            Using hr As New H5Assist.VB.H5Reader(hdfFilename)
                If hr.ExistsAsGroup(RASResults.sPlanInformationGroupName) Then
                    result = hr.TryReadStringAttributeScalar(RASResults.sPlanInformationGroupName, "Plan ShortID", "")
                End If
            End Using
            result = RasMapperLib.Utilities.Path.EnsureFileCharacters(result)
        Catch ex As Exception
        End Try
        Return result
    End Function
    ''' <summary>
    ''' This will not load the geometry.
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <returns></returns>
    Public Shared Function ReadPlanAttributes(filename As String) As PlanAttributes
        ' Returns an empty PlanAttributes rather than Nothing for a missing, invalid or unreadable
        ' file, so the PlanAttributes property always has an object to return.
        Try
            If System.IO.File.Exists(filename) AndAlso H5Reader.IsValid(filename) Then
                Using hr As New H5Reader(filename)
                    Return ReadPlanAttributes(hr)
                End Using
            End If
        Catch ex As Exception
            'just return a blank
        End Try
        Return New PlanAttributes
    End Function

    ''' <summary>
    ''' Fills what it can: an exception part-way through leaves the earlier fields set and the later
    ''' ones at their defaults.
    ''' </summary>
    Public Shared Function ReadPlanAttributes(hr As H5Assist.VB.H5Reader) As PlanAttributes
        Dim pa As New PlanAttributes

        Try
            Dim basePath As String = RASResults.sPlanInformationGroupName
            If Not hr.ExistsAsGroup(basePath) Then
                Return pa
            End If
            ' The title and the plan file each accept two attribute names, with Plan Title and
            ' Plan Filename taking precedence.
            If hr.ExistsAsAttribute(basePath, "Plan Title") Then
                pa.PlanTitle = hr.TryReadStringAttributeScalar(basePath, "Plan Title", "")
            ElseIf hr.ExistsAsAttribute(basePath, "Plan Name") Then
                pa.PlanTitle = hr.TryReadStringAttributeScalar(basePath, "Plan Name", "")
            End If
            If hr.ExistsAsAttribute(basePath, "Plan Filename") Then
                pa.PlanFilename = hr.TryReadStringAttributeScalar(basePath, "Plan Filename", "")
            ElseIf hr.ExistsAsAttribute(basePath, "Plan File") Then
                pa.PlanFilename = hr.TryReadStringAttributeScalar(basePath, "Plan File", "")
            End If
            pa.PlanShortID = hr.TryReadStringAttributeScalar(basePath, "Plan ShortID", "")

            pa.GeometryFilename = hr.TryReadStringAttributeScalar(basePath, "Geometry Filename", "")
            pa.GeometryTitle = hr.TryReadStringAttributeScalar(basePath, "Geometry Title", "")

            pa.FlowFilename = hr.TryReadStringAttributeScalar(basePath, "Flow Filename", "")
            pa.FlowTitle = hr.TryReadStringAttributeScalar(basePath, "Flow Title", "")

            pa.StartTimeString = hr.TryReadStringAttributeScalar(basePath, "Simulation Start Time", "")
            pa.EndTimeString = hr.TryReadStringAttributeScalar(basePath, "Simulation End Time", "")
            ' Start and end times are converted only when their strings are non-empty; otherwise
            ' the DateTime fields keep their defaults.
            If Not String.IsNullOrEmpty(pa.StartTimeString) Then
                pa.StartTime = RasMapperLib.Utilities.DSS.ConvertFromDSSDateTime(pa.StartTimeString)
            End If
            If Not String.IsNullOrEmpty(pa.EndTimeString) Then
                pa.EndTime = RasMapperLib.Utilities.DSS.ConvertFromDSSDateTime(pa.EndTimeString)
            End If
        Catch ex As Exception
            'Just return what you have
        End Try
        Return pa
    End Function

    ''' <summary>
    ''' Maps a profile name to its index. Max and Min map to the Integer.MaxValue and
    ''' Integer.MinValue sentinels used elsewhere in the class, and an unknown name gives -1.
    ''' Example: names {A, B, C} and B give 1.
    ''' </summary>
    Public Function ProfileIndex(name As String) As Integer
        If name = "Max" Then
            Return Integer.MaxValue
        ElseIf name = "Min" Then
            Return Integer.MinValue
        End If
        Dim names As String() = ProfileNames
        If names IsNot Nothing Then
            For i As Integer = 0 To names.Count - 1
                If name = names(i) Then
                    Return i
                End If
            Next
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Inverse of ProfileIndex: an index outside 0 to ProfileCount - 1 that is not a sentinel gives
    ''' an empty string.
    ''' </summary>
    Public Function ProfileName(index As Integer) As String
        If index = Integer.MaxValue Then
            Return "Max"
        ElseIf index = Integer.MinValue Then
            Return "Min"
        End If
        For i As Integer = 0 To ProfileCount - 1
            If index = i Then
                Return ProfileNames(i)
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Restores a profile from saved XML. Steady and non-unsteady results clamp the saved index to
    ''' the profile range. Unsteady results keep the Max and Min sentinels, clamp when no name was
    ''' saved, and otherwise pick the profile whose date is nearest the saved name, returning Max
    ''' when there are no profiles. Example: 5 profiles and a saved index of 9 clamp to 4.
    ''' </summary>
    Public Function SelectBestProfileIndex(indexFromXML As Integer, nameFromXML As String) As Integer
        If ProfileNames Is Nothing Then
            Return indexFromXML
        ElseIf SteadyHydraulics Then
            Return IntegerExtensionMethods.Bound(indexFromXML, 0, ProfileNames.Count - 1)
        ElseIf UnsteadyHydraulics Then
            If indexFromXML = Integer.MaxValue Then
                Return indexFromXML
            ElseIf indexFromXML = Integer.MinValue Then
                Return indexFromXML
            ElseIf String.IsNullOrEmpty(nameFromXML) Then
                Return IntegerExtensionMethods.Bound(indexFromXML, 0, ProfileNames.Count - 1)
            Else
                Try
                    If ProfileCount = 0 OrElse ProfileNames.First Is Nothing Then
                        Return Integer.MaxValue
                    End If
                    Return RasMapperLib.Utilities.DSS.NearestDSSDateIndex(ProfileNames, nameFromXML)
                Catch ex As Exception
                    Return IntegerExtensionMethods.Bound(indexFromXML, 0, ProfileNames.Count - 1)
                End Try
            End If
        Else
            Return IntegerExtensionMethods.Bound(indexFromXML, 0, ProfileNames.Count - 1)
        End If
    End Function
    ''' <summary>
    ''' Delegates to the base output block and returns -1 when there is no base output; the output
    ''' block collection itself must already exist.
    ''' </summary>
    Public Function ClosestProfileIndex(profileName As String) As Integer
        Dim baseOutput As TimeProfile = _outputBlocks.BaseOutput
        If baseOutput Is Nothing Then
            Return -1
        End If
        Return baseOutput.ClosestProfileIndex(profileName)
    End Function

    ''' <summary>
    ''' values is left unchanged when the dataset is missing.
    ''' </summary>
    Public Sub ReadProfileData(datasetName As String, row As Integer, ByRef values(,) As Single)
        Using hr As New H5Reader(SourceFilename)
            If hr.ExistsAsDataset(datasetName) Then
                hr.ReadRow(datasetName, row, values)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' gc must be a valid index into the grain class array, which exists only for results with a
    ''' sediment group.
    ''' </summary>
    Public Function GrainClassName(gc As Integer) As String
        Return _sedimentGrainClasses(gc)
    End Function

    ''' <summary>
    ''' Only the first 20 entries are searched, the comparison is exact and case-sensitive, and -1
    ''' means not found.
    ''' </summary>
    Public Function GrainClassIndex(gc_called As String) As Integer
        For i As Integer = 0 To Math.Min(19, _sedimentGrainClasses.Length - 1)
            If _sedimentGrainClasses(i).Equals(gc_called) Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Looks up the XSIndex row of the info dataset for the given profile and hands its first two
    ''' integers to ReadRows as the row range of the matching values dataset. Both dataset names are
    ''' built as the group path, then Station Elevation with the profile in parentheses, then an
    ''' info or values suffix. Throws when the info dataset does not exist.
    ''' </summary>
    Public Sub ReadSedXS(datasetName As String, XSIndex As Integer, profile As String, ByRef values(,) As Single)
        Dim rowval(0, 0) As Int32
        Using hr As New H5Reader(SourceFilename)
            datasetName = datasetName & "/Station Elevation (" & profile & ")"
            If Not hr.ExistsAsDataset(datasetName & " info") Then
                Throw New ApplicationException("No Data Set By This name: " & datasetName)
            End If
            hr.ReadRow(datasetName & " info", XSIndex, rowval)
            hr.ReadRows(datasetName & " values", rowval(0, 0), rowval(0, 1), values)
        End Using
    End Sub

    ''' <summary>
    ''' Collects animatable result maps in tree order. Unless unchecked nodes are included, an
    ''' unchecked node and its whole subtree are skipped.
    ''' </summary>
    Public Function AnimatableMaps(includeUncheckedNodes As Boolean) As List(Of RASResultsMap)
        Dim maps As New List(Of RASResultsMap)
        RecurseNodesForAnimateableMaps(Me.Nodes, includeUncheckedNodes, maps)
        Return maps
    End Function
    Private Sub RecurseNodesForAnimateableMaps(nodes As TreeNodeCollection, includeUncheckedNodes As Boolean, maps As List(Of RASResultsMap))
        For Each n As TreeNode In nodes
            If includeUncheckedNodes OrElse n.Checked Then
                If TypeOf (n) Is RASResultsMap Then
                    Dim rm As RASResultsMap = DirectCast(n, RASResultsMap)
                    If rm.CanAnimate Then
                        maps.Add(rm)
                    End If
                End If
                If includeUncheckedNodes OrElse n.Checked Then
                    RecurseNodesForAnimateableMaps(n.Nodes, includeUncheckedNodes, maps)
                End If
            End If
        Next
    End Sub


#End Region

    ''' <summary>
    ''' A folder beside the results file, named after the plan short ID with each invalid file-name
    ''' character replaced by an underscore; empty when there is no short ID. Example: the ID a/b
    ''' gives the folder a_b.
    ''' </summary>
    Public ReadOnly Property OutputFolder() As String
        Get
            Dim id As String = Me.PlanAttributes.PlanShortID
            If String.IsNullOrEmpty(id) Then Return ""
            For Each c As Char In System.IO.Path.GetInvalidFileNameChars
                id = id.Replace(c, "_"c)
            Next
            Return System.IO.Path.GetDirectoryName(Me.SourceFilename) & System.IO.Path.DirectorySeparatorChar & id
        End Get
    End Property

    ''' <summary>
    ''' A results layer cannot be moved to another level or renamed, and its base group type is
    ''' ResultsGroup.
    ''' </summary>
    Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean
        Get
            Return _CanMoveToAnotherLevel
        End Get
    End Property

    Private _CanMoveToAnotherLevel As Boolean = False

    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            Return _CanRename
        End Get
    End Property

    Private _CanRename As Boolean = False

    Public Overrides ReadOnly Property BaseGroupType As Type
        Get
            Return _BaseGroupType
        End Get
    End Property

    Private _BaseGroupType As Type = GetType(ResultsGroup)

    Public ReadOnly Property UnitsSystemLabel As String
        Get
            If _UnitsSystemLabel = "" Then
                ReadUnitsSystem()
            End If
            Return _UnitsSystemLabel
        End Get
    End Property


    Public ReadOnly Property SIUnits As Boolean
        Get
            If _UnitsSystemLabel = "" Then
                ReadUnitsSystem()
            End If
            Return _SIUnits
        End Get
    End Property


    ''' <summary>
    ''' Taken from the geometry on first access and cached in the base class field.
    ''' </summary>
    Public Overrides ReadOnly Property Extent As Extent
        Get
            If _extent Is Nothing Then
                _extent = Me.Geometry.Extent
            End If
            Return _extent
        End Get
    End Property

    ''' <summary>
    ''' Created once on first access. It is Nothing when there are no cross sections. A missing file
    ''' or a construction error is recorded on ErrorMessage and also gives Nothing, so a later
    ''' access tries again.
    ''' </summary>
    Public ReadOnly Property FlowDistribution As Render.FlowDistributionData
        Get
            Try
                If _flowDistribution Is Nothing Then
                    If Me.Geometry.XS.FeatureCount <= 0 Then
                        Return Nothing
                    End If
                    If System.IO.File.Exists(Me.SourceFilename) Then
                        _flowDistribution = New Render.FlowDistributionData(Me)
                    Else
                        Throw New Exception("Results file '" & System.IO.Path.GetFileName(Me.SourceFilename) & "' doesn't exist.")
                    End If
                End If
                Return _flowDistribution
            Catch ex As Exception
                ErrorMessage = ex.Message
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property SteadyHydraulics() As Boolean
        Get
            Return (_hydraulicsComputeMethod = HydraulicsComputeMethod.Steady)
        End Get
    End Property
    Public ReadOnly Property QuasiUnsteadyHydraulics() As Boolean
        Get
            Return (_hydraulicsComputeMethod = HydraulicsComputeMethod.Quasi)
        End Get
    End Property
    Public ReadOnly Property UnsteadyHydraulics() As Boolean
        Get
            Return (_hydraulicsComputeMethod = HydraulicsComputeMethod.Unsteady)
        End Get
    End Property
    Public ReadOnly Property UnsteadySediment() As Boolean
        Get
            Return _unsteadySediment
        End Get
    End Property
    ''' <summary>
    ''' Always False, consistent with LoadFileStructure mapping uncertainty files to Unknown.
    ''' </summary>
    Public ReadOnly Property UncertaintyAnalysis() As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' These profile properties read through the base output block with null propagation and give
    ''' Nothing when no block is loaded.
    ''' </summary>
    Public ReadOnly Property ProfileNames() As String()
        Get
            Return _outputBlocks?.BaseOutput?.ProfileNames
        End Get
    End Property
    Public ReadOnly Property ProfileSedNames() As String()
        Get
            Return _outputBlocks?.SedimentProfiles?.ProfileNames
        End Get
    End Property
    Public ReadOnly Property ProfileSedXSNames() As String()
        Get
            Return _outputBlocks?.SedimentXSProfiles?.ProfileNames
        End Get
    End Property
    Public ReadOnly Property ProfileCount() As Integer
        Get
            If _outputBlocks Is Nothing Then Return 0
            Return _outputBlocks.BaseProfileCount
        End Get
    End Property
    Public ReadOnly Property ProfileSimulationTimes() As Double()
        Get
            Return _outputBlocks?.BaseOutput?.SimulationTimes
        End Get
    End Property
    ''' <summary>
    ''' The first profile name is converted as a DSS date string to give the start, and
    ''' SimulationEnd converts the last; both give MinValue when there are no profiles.
    ''' </summary>
    Public ReadOnly Property SimulationStart As DateTime
        Get
            Dim profileNamesS = ProfileNames
            If profileNamesS.IsNullOrEmpty Then
                Return Date.MinValue
            Else
                Return RasMapperLib.Utilities.DSS.ConvertFromDSSDateTime(profileNamesS.First)
            End If
        End Get
    End Property
    Public ReadOnly Property SimulationEnd As DateTime
        Get
            Dim profileNamesS = ProfileNames
            If profileNamesS.IsNullOrEmpty Then
                Return Date.MinValue
            Else
                Return RasMapperLib.Utilities.DSS.ConvertFromDSSDateTime(profileNamesS.Last)
            End If
        End Get
    End Property

    Public ReadOnly Property ProfileDates() As Double()
        Get
            Return _outputBlocks?.BaseOutput?.ProfileDates
        End Get
    End Property
    ''' <summary>
    ''' Computed once from the base output and SimulationStart, then kept for the object's lifetime;
    ''' reloading the file structure does not reset it. The two DSS date caches below behave the
    ''' same way.
    ''' </summary>
    Private Property _profileDateTimes As DateTime() = Nothing
    Public ReadOnly Property ProfileDateTimes() As DateTime()
        Get
            If _profileDateTimes Is Nothing Then
                _profileDateTimes = _outputBlocks?.BaseOutput?.GetDateTimes(SimulationStart)
            End If
            Return _profileDateTimes
        End Get
    End Property
    Private Property _dssHydrographDateTimes As DateTime() = Nothing
    Public ReadOnly Property DSSHydrographDateTimes As DateTime()
        Get
            If _dssHydrographDateTimes Is Nothing Then
                _dssHydrographDateTimes = _outputBlocks?.DSSHydrographOutput?.GetDateTimes(SimulationStart)
            End If
            Return _dssHydrographDateTimes
        End Get
    End Property
    Private Property _dssProfileDateTimes As DateTime() = Nothing
    Public ReadOnly Property DSSProfileDateTimes As DateTime()
        Get
            If _dssProfileDateTimes Is Nothing Then
                _dssProfileDateTimes = _outputBlocks?.DSSProfileOutput?.GetDateTimes(SimulationStart)
            End If
            Return _dssProfileDateTimes
        End Get
    End Property
    ''' <summary>
    ''' Treats profile dates as days, so the difference of the first two times 86400 gives seconds.
    ''' Example: 0.5 and 0.541667 give about 3600. Needs at least two profile dates.
    ''' </summary>
    Public ReadOnly Property MappingDTSeconds As Single
        Get
            Return CSng((ProfileDates(1) - ProfileDates(0)) * 24 * 60 * 60)
        End Get
    End Property
    ''' <summary>
    ''' Spacing of the first two DSS hydrograph times in seconds, or 0 when fewer than two times
    ''' exist; DssProfileDTSeconds does the same for profile output.
    ''' </summary>
    Public ReadOnly Property DssHydrographDTSeconds As Single
        Get
            Dim hydroTimes As DateTime() = Me.DSSHydrographDateTimes
            If hydroTimes Is Nothing OrElse hydroTimes.Count < 2 Then Return 0
            Return CSng((hydroTimes(1) - hydroTimes(0)).TotalSeconds)
        End Get
    End Property
    Public ReadOnly Property DssProfileDTSeconds As Single
        Get
            Dim profileTimes As DateTime() = Me.DSSProfileDateTimes
            If profileTimes Is Nothing OrElse profileTimes.Count < 2 Then Return 0
            Return CSng((profileTimes(1) - profileTimes(0)).TotalSeconds)
        End Get
    End Property
    ''' <summary>
    ''' Routes an output block name to its time step. Empty or Base Output uses the mapping
    ''' interval, and an unrecognised name gives 0.
    ''' </summary>
    Public Function GetOutputTimestepInSeconds(Optional outputBlock As String = "") As Single
        If String.IsNullOrEmpty(outputBlock) OrElse outputBlock = "Base Output" Then
            Return Me.Geometry.Results.MappingDTSeconds
        ElseIf outputBlock = "DSS Hydrograph Output" Then
            Return Me.Geometry.Results.DssHydrographDTSeconds
        ElseIf outputBlock = "DSS Profile Output" Then
            Return Me.Geometry.Results.DssProfileDTSeconds
        Else
            Return 0
        End If
    End Function


    ''' <summary>
    ''' Counts active suppressions in a shared counter. Each instance adds one when it is created
    ''' and removes one on Dispose, so nested Using blocks stack and the count returns to its
    ''' earlier value when they all end.
    ''' </summary>
    Public Class SourceFileChangedSuppressor
        Implements IDisposable
        Public Shared SuppressedSemaphore As Integer = 0
        Public Sub New()
            SuppressedSemaphore += 1
        End Sub
        Protected Overridable Sub Dispose(disposing As Boolean)
            SuppressedSemaphore -= 1
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class

    ''' <summary>
    ''' Every result map under this layer at any depth, checked or not, with each parent listed
    ''' before its children.
    ''' </summary>
    Public Function FindAllMaps() As List(Of RASResultsMap)
        Dim maps As New List(Of RASResultsMap)
        FindMaps(Me.Nodes, maps)
        Return maps
    End Function
    Private Sub FindMaps(treeNodes As TreeNodeCollection, maps As List(Of RASResultsMap))
        For Each tn As TreeNode In treeNodes
            If TypeOf (tn) Is RASResultsMap Then
                maps.Add(DirectCast(tn, RASResultsMap))
            End If
            If tn.Nodes.Count > 0 Then
                FindMaps(tn.Nodes, maps)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns the map types available for the hydraulics compute method.
    ''' </summary>
    ''' <returns></returns>
    Public Function AvailableHydraulicsMapTypes() As List(Of Mapping.MapTypes)
        ' Unsteady and steady results return the fixed list for their method; quasi-unsteady and
        ' unknown results get an empty list.
        Dim mapTypes As New List(Of String)
        If Me.UnsteadyHydraulics Then
            Return Mapping.MapTypes.UnsteadyTypes
        ElseIf Me.SteadyHydraulics Then
            Return Mapping.MapTypes.SteadyTypes
        Else
            Return New List(Of Mapping.MapTypes)
        End If
    End Function
    ''' <summary>
    ''' Starts from a copy of the unsteady types. When a 2D area exists, it adds generic types found
    ''' for the first mesh in the Base Output, Sediment Bed and Sediment Transport blocks, sorted by
    ''' index within each group. Plottable entries are added, except water surface at location 0 and
    ''' face velocity.
    ''' </summary>
    Public Function AllAvailableMapTypes() As List(Of Mapping.MapTypes)
        Dim mapTypes As New List(Of String)
        If Me.UnsteadyHydraulics Then
            Dim l As New List(Of RasMapperLib.Mapping.MapTypes)(RasMapperLib.Mapping.MapTypes.UnsteadyTypes)
            If Geometry.D2FlowArea.FeatureCount() > 0 Then
                Using hr As New H5Assist.VB.H5Reader(Me.SourceFilename)
                    Dim d2Name As String = Geometry.D2FlowArea.GetFeatureName(0)
                    Dim nameMaps As List(Of String) = Me.OutputBlocks.Blocks.Select(Function(b) b.Key).Where(Function(b) RasMapperLib.Mapping.Generic2DMapParameters.HasGenericDatasets(hr, b, d2Name)).ToList
                    For Each om As String In nameMaps
                        If om = "Base Output" OrElse om = "Sediment Bed" OrElse om = "Sediment Transport" Then
                            Dim genDsets As Dictionary(Of String, List(Of RasMapperLib.Mapping.Generic2DMapParameters)) = RasMapperLib.Mapping.Generic2DMapParameters.AvailableGenericDatasets(hr, om, d2Name)
                            For Each gk In genDsets.Keys
                                Dim sortedList = genDsets(gk).OrderBy(Function(g2m) g2m.Index)
                                For Each g2m In sortedList
                                    If g2m.CanPlot Then
                                        If g2m.Name = "Water Surface" AndAlso g2m.Location = 0 Then
                                            Continue For
                                        End If
                                        If g2m.Name = "Velocity" AndAlso g2m.Location = RasMapperLib.Mapping.Location.Face Then
                                            Continue For
                                        End If
                                        ' A Bed Change variable on sub-cells or sub-faces also
                                        ' yields a derived Bed Elevation type, added just before
                                        ' the original. Example: Hydraulic Bed Change on SubCell
                                        ' gives the dataset SubCell Hydraulic Bed Elevation.
                                        If g2m.Location = RasMapperLib.Mapping.Location.SubCell OrElse g2m.Location = RasMapperLib.Mapping.Location.SubFace Then
                                            If g2m.Name.Contains("Bed Change") Then
                                                Dim newG2P As New RasMapperLib.Mapping.Generic2DMapParameters(g2m)
                                                newG2P.Name = "Bed Elevation"
                                                Dim hydraulicsIncluded As Boolean = g2m.Name.Contains("Hydraulic")
                                                Dim hydraulicString As String = ""
                                                If hydraulicsIncluded Then
                                                    hydraulicString = "Hydraulic "
                                                End If
                                                newG2P.HDFDataset = g2m.Location.ToString() & " " & hydraulicString & "Bed Elevation"
                                                l.Add(New RasMapperLib.Mapping.Generic2DMapType(om, newG2P.HDFDataset, newG2P.Name, newG2P.HasMinMax, newG2P.Units))
                                            End If
                                        End If
                                        l.Add(New RasMapperLib.Mapping.Generic2DMapType(om, g2m.HDFDataset, g2m.Name, g2m.HasMinMax, g2m.Units))
                                    End If
                                Next
                            Next
                        End If
                    Next
                End Using
            End If
            Return l
        ElseIf Me.SteadyHydraulics Then
            Return Mapping.MapTypes.SteadyTypes
        Else
            Return New List(Of Mapping.MapTypes)
        End If
    End Function

End Class
