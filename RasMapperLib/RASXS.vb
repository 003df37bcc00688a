' Keeps the cross-section layer: each feature is a cut-line polyline whose table row holds names,
' reach lengths, bank and levee stations, coefficients, Manning's n, blocked areas and an
' IProfileInfo that yields the station-elevation profile. Loading from HDF5 shifts every
' station-valued field by a per-row offset so profiles start at zero in memory; saving undoes that
' shift, writes, then reapplies it. Bank and levee property objects are derived from those columns
' and the profile, and are rebuilt, banks first, whenever stations change. River stations come
' from each cut line's crossing with a river line and are rounded to fit between neighbouring
' sections.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Runtime.CompilerServices
Imports Geospatial
Imports Geospatial.GDALAssist
Imports H5Assist
Imports H5Assist.VB
Imports H5Reader = H5Assist.VB.H5Reader
Imports H5Writer = H5Assist.VB.H5Writer
Imports H5Assist.Identifiers
Imports Utility
Imports Utility.Console
Imports Utility.Systems
Imports Utility.Extensions

#If _REMOTE_IMAGE_READS_ Then
Imports Web
#End If

''' <summary>
''' Feature rows are addressed by index (fid, xsid or xsID in the methods below), and every getter
''' and setter reads or writes one named column of that row. The column names registered in
''' LoadDefaultAttributeColumns therefore tie together this class, the HDF layout and any other
''' layer that reads these rows.
''' </summary>
Public Class RASXS
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer, IHasRRRSLayer, IHasProfileProperties
    ''' <summary>
    ''' Exposes the cross-section HDF group constant through the IGeometryLayer interface, so shared
    ''' geometry code can find this layer's group without knowing the concrete type.
    ''' </summary>
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String = HDFGroupName Implements IGeometryLayer.HDFGroupName

#Region " Constants "
    ''' <summary>
    ''' Column holding the computed river station as a Double. ClearRRRSColumns and
    ''' SetRiverReachGeospatially put NaN here when the river assignment is lost, and
    ''' ComputeSetRRRSInternal writes the rounded value it chose for the station name.
    ''' </summary>
    Public Const sRiverStationComputed As String = "ComputedUnroundedRS"

    ''' <summary>
    ''' Reach-length column names. The same strings are the DataTable column names and the keys
    ''' passed to HDF5Storage.ReadColumns for the older layout, where their order must match the
    ''' dataset's column order (left, channel, right).
    ''' </summary>
    Public Const sLengthLOB As String = "Length LOB"
    Public Const sLengthChan As String = "Length Channel"
    Public Const sLengthROB As String = "Length ROB"

    ''' <summary>
    ''' Loss-coefficient column names. SetupNewCrossSection seeds the steady pair with 0.1 and 0.3
    ''' and the unsteady pair with 0, and the older HDF layout reads all six from one dataset in the
    ''' order listed here.
    ''' </summary>
    Public Const sContractionCoef As String = "Steady Contr. Coef."
    Public Const sExpansionCoef As String = "Steady Expan. Coef."
    Public Const sUSFContractionCoef As String = "Unsteady Contr. Coef."
    Public Const sUSFExpansionCoef As String = "Unsteady Expan. Coef."
    Public Const sMinorLoss As String = "Minor Loss"
    Public Const sSkew As String = "Skew"
    Public Const sLBank As String = "Left Bank"
    Public Const sRBank As String = "Right Bank"
    Public Const sLLevee As String = "Levee Left Sta."
    Public Const sLLeveeElev As String = "Levee Left Elev."
    Public Const sRLevee As String = "Levee Right Sta."
    Public Const sRLeveeElev As String = "Levee Right Elev."
    Public Const sProfile As String = "Profile"
    Public Const sBankProperties As String = "Bank Properties"
    Public Const sLeveeProperties As String = "Levee Properties"
    Public Const sManningN As String = "Manning Data"
    Public Const sFrictionMode As String = "Friction Mode"
    Public Const sBasicMannFricMode As String = "Basic Mann n"
    Public Const sHorizontalMannFricMode As String = "Horiz Mann n"

    ''' <summary>
    ''' Hydraulic-property table settings. GetHydraulicTableParameters gathers these six columns
    ''' into one object, and the binary stream writes them after the coefficients as Int32, Single,
    ''' Single, Int32, Int32, Int32.
    ''' </summary>
    Public Const sHPVertSlices As String = "HP Vert. Slices"
    Public Const sHPStartElev As String = "HP Start Elev."
    Public Const sHPVertIncr As String = "HP Vert. Incr."
    Public Const sHPLOBSlices As String = "HP ROB Slices"
    Public Const sHPChanSlices As String = "HP Chan. Slices"
    Public Const sHPROBSlices As String = "HP LOB Slices"

    Public Const sPilotChannelInvert As String = "Pilot Channel Invert"
    Public Const sPilotChannelWidth As String = "Pilot Channel Width"
    Public Const sPilotChannelMann As String = "Pilot Channel Mann."

    ''' <summary>
    ''' Deck settings: the Preissman flag column plus two profile-info columns filled from the Deck
    ''' Low and Deck High HDF groups. Both deck profiles take part in the stationing offset shift,
    ''' like the main profile.
    ''' </summary>
    Public Const sDeckPreissmanSlot As String = "Deck Preissman Slot"
    Public Const sDeckLowStaElev As String = "Low Deck Sta/Elev"
    Public Const sDeckHighStaElev As String = "High Deck Sta/Elev"

    Public Const sRatingCurveHWCheck As String = "Rating Curve HW Check"
    Public Const sRatingCurve As String = "Rating Curve"

    ''' <summary>
    ''' Column names for the per-row lists of IneffectiveBlock and Obstruction values. These lists
    ''' are stored as objects in the row and are loaded from, and saved to, the info/blocks dataset
    ''' pairs defined further down.
    ''' </summary>
    Public Const sIneffectiveRegions As String = "Ineffective Regions"
    Public Const sBlockedObstructions As String = "Blocked Obstructions"

    ''' <summary>
    ''' Ice parameters are read by the older per-dataset layout as three Integer columns followed by
    ''' twelve Single columns, in the order listed here.
    ''' </summary>
    Public Const sIceJamChannel As String = "Ice Jam (Channel)"
    Public Const sIceJamOB As String = "Ice Jam (Overbank)"
    Public Const sIceJamFixedMann As String = "Ice Fixed Mann. n"
    Public Const sIceThicknessLeftOB As String = "Ice Thickness (Left OB)"
    Public Const sIceThicknessChannel As String = "Ice Thickness (Channel)"
    Public Const sIceThicknessRightOB As String = "Ice Thickness (Right OB)"
    Public Const sIceMannLeftOB As String = "Ice Mann. n (Left OB)"
    Public Const sIceMannChannel As String = "Ice Mann. n (Channel)"
    Public Const sIceMannRightOB As String = "Ice Mann. n (Right OB)"
    Public Const sIceSpecificGravity As String = "Ice Specific Gravity"
    Public Const sIceFrictionAngle As String = "Ice Friction Angle"
    Public Const sIcePorosity As String = "Ice Porosity"
    Public Const sIceK1 As String = "Ice K1"
    Public Const sIceMaxMeanVel As String = "Ice Max Mean Velocity"
    Public Const sIceCohesion As String = "Ice Cohesion"

    ''' <summary>
    ''' Per-row amount added to true stations to get the in-memory, zero-based stations. After an
    ''' HDF load it is minus the profile's first station; it is 0 for profiles built from the
    ''' terrain or by line preserving. It is NaN (the getter's default) when never set, and the
    ''' stationing shifts then skip the row.
    ''' </summary>
    Private Const sStationOffset As String = "Stationing Offset"

    ''' <summary>
    ''' The HDF paths below all sit under the cross-section group. For ineffective areas and
    ''' obstructions, each Info dataset holds one (starting index, count) row per feature, and its
    ''' Blocks partner holds the flattened compound records those rows point into.
    ''' </summary>
    Public Const HDFGroupName As String = RASGeometry.HDFGroupCrossSections
    Private Const HDFGroupStationElevation As String = RASGeometry.HDFGroupCrossSections & "/Station Elevation"
    Private Const HDFGroupStationElevationInfo As String = RASGeometry.HDFGroupCrossSections & "/Station Elevation Info"
    Private Const HDFGroupStationElevationValues As String = RASGeometry.HDFGroupCrossSections & "/Station Elevation Values"
    Private Const HDFGroupDeckLow As String = RASGeometry.HDFGroupCrossSections & "/Deck Low"
    Private Const HDFGroupDeckHigh As String = RASGeometry.HDFGroupCrossSections & "/Deck High"
    Private Const HDFGroupRatingCurve As String = RASGeometry.HDFGroupCrossSections & "/Rating Curve"
    Private Const HDFGroupObstructions As String = RASGeometry.HDFGroupCrossSections & "/Obstruction"
    Private Const HDFGroupObstructionInfo As String = RASGeometry.HDFGroupCrossSections & "/Obstruction Info"
    Private Const HDFGroupObstructionValues As String = RASGeometry.HDFGroupCrossSections & "/Obstruction Blocks"
    Private Const HDFGroupIneffective As String = RASGeometry.HDFGroupCrossSections & "/Ineffective"
    Private Const HDFGroupIneffectiveInfo As String = RASGeometry.HDFGroupCrossSections & "/Ineffective Info"
    Private Const HDFGroupIneffectiveValues As String = RASGeometry.HDFGroupCrossSections & "/Ineffective Blocks"

    ''' <summary>
    ''' Names of the plot options offered by GetStaticPlotOptions; sPlotManningsNOption is public so
    ''' other code can look the option up by name.
    ''' </summary>
    Private Const sPlotBankStationsOption As String = "Bank Stations"
    Private Const sPlotIneffectiveAreasOption As String = "Ineffective Areas"
    Private Const sPlotBlockedObstructionsOption As String = "Blocked Obstructions"
    Public Const sPlotManningsNOption As String = "Manning's n Values"
    Private Const sPlotReachLengthsOption As String = "Reach Lengths"
    Private Const sPlotRValueOption As String = "Ratio of Cut Line to XS Line"

    Private RSDecimalFormat As String = "0.00"

    Friend Const sUnitsRiverStation As String = "UnitsRiverStation"
    Friend Const sRiverStationDecimalPlaces As String = "RiverStationDecimalPlaces"
#End Region

#Region " Members "
    ''' <summary>
    ''' Column name for a hidden Boolean flag per row, read and written only through
    ''' GetIsDefaultCenterline and SetIsDefaultCenterline.
    ''' </summary>
    Private Const IsDefaultCenterline As String = "Default Centerline"
    ''' <summary>
    ''' Lazily built map from the river name concatenated with the reach name to the first row, last
    ''' row and row count of that reach. It is built only when Nothing, by ComputeXSStation or
    ''' GetRiverReachXSData, and is then reused.
    ''' </summary>
    Private _riverReachXSData As Dictionary(Of String, RiverReachXSData) = Nothing
    ''' <summary>
    ''' Lazily built map from an output-block HDF path to a second map, from this layer's fid to the
    ''' cross section's position inside that output block. Filled by
    ''' EnsureBaseFIDToLocalFIDDictionary.
    ''' </summary>
    Private _outputTypeToBaseFIDToLocalFID As Dictionary(Of String, Dictionary(Of Integer, Integer))

    ''' <summary>
    ''' Backing properties for the IHasRRRSLayer settings; they are private here, so other code
    ''' reaches them only through the interface.
    ''' </summary>
    Private Property _unitsRiverStation As SharedData.EnumRSUnits Implements IHasRRRSLayer.UnitsRiverStation
    Private Property _riverStationDecimalPlaces As Integer Implements IHasRRRSLayer.RiverStationDecimalPlaces
    ''' <summary>
    ''' Column names for the cached ratio of cut-line length to profile length and for its validity
    ''' flag, used by GetRValue and the cached accessors.
    ''' </summary>
    Public Const sRColName As String = "Cutline to XS Ratio"
    Public Const sRColNameValid As String = "Cutline to XS Ratio Valid"

#End Region

#Region " Properties "
    Private _Geometry As RASGeometry
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    Private _ForwardEditRequestsToParent As Boolean = True
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get
    End Property

    Private _SimpleFeatureTypeName As String = "Cross Sections"
    Public Overrides Property SimpleFeatureTypeName As String
        Get
            Return _SimpleFeatureTypeName
        End Get
        Set(value As String)
            _SimpleFeatureTypeName = value
        End Set
    End Property

    Private _CanRename As Boolean = False
    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            Return _CanRename
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Cross Sections"
        End Get
    End Property
#End Region

#Region " Constructors "
    ''' <summary>
    ''' Passes the layer name and the geometry's source file to the base layer, and keeps the
    ''' geometry for river, terrain and results lookups; the two True arguments are base-class
    ''' flags.
    ''' </summary>
    Public Sub New(geometry As RASGeometry)
        MyBase.New("Cross Sections", geometry.SourceFilename, True, True)
        _Geometry = geometry
    End Sub
#End Region

#Region " Methods "
    ''' <summary>
    ''' Declares the feature-table schema. Managed columns carry a short display alias and a view
    ''' state. Columns added with AddAttributeColumn hold objects (bank and levee properties,
    ''' profile infos, block lists, Manning's n) that this class fills itself. Every column name
    ''' used by the getters and setters further down must be registered here, or those accessors
    ''' have no column to read.
    ''' </summary>
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()

        Dim dcgRRRS As New DataColumnGroup("River, Reach, River Station", True)
        AddManagedAttributeColumn("River", "River", GetType(String), dcgRRRS, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("Reach", "Reach", GetType(String), dcgRRRS, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("River Station", "RS", GetType(String), dcgRRRS, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Node Name", "Name", GetType(String), dcgRRRS, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Node Descriptions", "Description", GetType(String), dcgRRRS, DataColumnViewState.FreeRange, False)

        Dim dcgBankProperties As New DataColumnGroup("Bank Parameters", True)
        AddManagedAttributeColumn(sLBank, sLBank, GetType(Single), dcgBankProperties, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sRBank, sRBank, GetType(Single), dcgBankProperties, DataColumnViewState.FreeRange, False)
        ' Invisible tagalong holding a BankProperties object derived from the two bank stations
        ' and the cut line. ProcessBankStationData rebuilds it, and GetBankProperties refreshes it
        ' when the stations have drifted.
        AddAttributeColumn(sBankProperties, GetType(BankProperties), dcgBankProperties, DataColumnViewState.Invisible)

        Dim dcgReachLengths As New DataColumnGroup(sPlotReachLengthsOption, True)
        AddManagedAttributeColumn(sLengthLOB, "Len Left", GetType(Single), dcgReachLengths, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sLengthChan, "Len Channel", GetType(Single), dcgReachLengths, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sLengthROB, "Len Right", GetType(Single), dcgReachLengths, DataColumnViewState.FreeRange, False)
        AddAttributeColumn(sRiverStationComputed, GetType(Double), dcgReachLengths, DataColumnViewState.Invisible)

        Dim dcgMannN As New DataColumnGroup("Manning's n", False)
        ' Manning's n is stored as a Point2DCollection of (station, n) points. In basic friction
        ' mode, SaveManningsProfileData turns its first three n values into left, channel and
        ' right breakpoints.
        AddAttributeColumn(sManningN, GetType(Point2DCollection), dcgMannN, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sFrictionMode, sFrictionMode, GetType(String), dcgMannN, DataColumnViewState.GrayedOut, False)

        Dim dcgIneffective As New DataColumnGroup(sPlotIneffectiveAreasOption, False)
        AddAttributeColumn(sIneffectiveRegions, GetType(List(Of IneffectiveBlock)), dcgIneffective, DataColumnViewState.GrayedOut)

        Dim dcgObstructions As New DataColumnGroup("Blocked Obstructions", False)
        AddAttributeColumn(sBlockedObstructions, GetType(List(Of Obstruction)), dcgObstructions, DataColumnViewState.GrayedOut)

        Dim dcgContractionExpansionLossParameters As New DataColumnGroup("Contraction/Expansion/Loss Parameters", False)
        AddManagedAttributeColumn(sContractionCoef, "Contr", GetType(Single), dcgContractionExpansionLossParameters, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sExpansionCoef, "Expan", GetType(Single), dcgContractionExpansionLossParameters, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sUSFContractionCoef, "Contr (USF)", GetType(Single), dcgContractionExpansionLossParameters, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sUSFExpansionCoef, "Expan (USF)", GetType(Single), dcgContractionExpansionLossParameters, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sMinorLoss, sMinorLoss, GetType(Single), dcgContractionExpansionLossParameters, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sSkew, sSkew, GetType(Single), dcgContractionExpansionLossParameters, DataColumnViewState.FreeRange, False)

        Dim dcgLevee As New DataColumnGroup("Levee Parameters", False)
        AddManagedAttributeColumn(sLLevee, "Left Levee Sta", GetType(Single), dcgLevee, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sLLeveeElev, "Left Levee Elev", GetType(Single), dcgLevee, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sRLevee, "Right Levee Sta", GetType(Single), dcgLevee, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sRLeveeElev, "Right Levee Elev", GetType(Single), dcgLevee, DataColumnViewState.FreeRange, False)
        AddAttributeColumn(sLeveeProperties, GetType(LeveeProperties), dcgLevee, DataColumnViewState.Invisible)

        Dim dcgHydraulicTableParameters As New DataColumnGroup("Hydraulic Properties", False)
        AddManagedAttributeColumn(sHPVertSlices, "HP Count", GetType(Integer), dcgHydraulicTableParameters, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sHPStartElev, "HP Start Elev", GetType(Single), dcgHydraulicTableParameters, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sHPVertIncr, "HP Vert Incr", GetType(Single), dcgHydraulicTableParameters, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sHPLOBSlices, sHPROBSlices, GetType(Integer), dcgHydraulicTableParameters, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sHPChanSlices, "HP Chan Slices", GetType(Integer), dcgHydraulicTableParameters, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sHPROBSlices, sHPLOBSlices, GetType(Integer), dcgHydraulicTableParameters, DataColumnViewState.FreeRange, False)

        Dim dcgProfiles As New DataColumnGroup("Terrain/Profile", False)
        ' The profile column holds an IProfileInfo rather than points. A row can therefore defer
        ' to a terrain query, an in-memory profile, saved metadata or an empty placeholder, and
        ' GetProfile asks it for the actual Profile.
        AddAttributeColumn(sProfile, GetType(IProfileInfo), dcgProfiles, DataColumnViewState.GrayedOut)
        ' Track Terrain and Auto Update are not written to HDF. HDFLoadFeatureTable sets both
        ' False after loading, while SetupNewCrossSection sets both True for a freshly drawn
        ' section.
        AddAttributeColumn("Track Terrain", GetType(Boolean), dcgProfiles, DataColumnViewState.FreeRange)
        AddAttributeColumn("Auto Update", GetType(Boolean), dcgProfiles, DataColumnViewState.Invisible)

        Dim dcgPilotChannel As New DataColumnGroup("Pilot Channel", False)
        AddManagedAttributeColumn(sPilotChannelInvert, "PC Invert", GetType(Single), dcgPilotChannel, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sPilotChannelWidth, "PC Width", GetType(Single), dcgPilotChannel, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sPilotChannelMann, "PC Mann", GetType(Single), dcgPilotChannel, DataColumnViewState.FreeRange, False)

        Dim dcgDeck As New DataColumnGroup("Deck Data", False)
        AddManagedAttributeColumn(sDeckPreissmanSlot, sDeckPreissmanSlot, GetType(Boolean), dcgDeck, DataColumnViewState.GrayedOut, False)
        AddAttributeColumn(sDeckLowStaElev, GetType(IProfileInfo), dcgDeck, DataColumnViewState.GrayedOut)
        AddAttributeColumn(sDeckHighStaElev, GetType(IProfileInfo), dcgDeck, DataColumnViewState.GrayedOut)

        Dim dcgRatingCurve As New DataColumnGroup("Rating Curves", False)
        AddManagedAttributeColumn(sRatingCurveHWCheck, "RC HW Check", GetType(Boolean), dcgRatingCurve, DataColumnViewState.GrayedOut, False)
        AddAttributeColumn(sRatingCurve, GetType(IProfileInfo), dcgRatingCurve, DataColumnViewState.GrayedOut)

        Dim dcgIceInfo As New DataColumnGroup("Ice Info", False)
        '' Ice Params Int
        AddManagedAttributeColumn(sIceJamChannel, "Ice Jam Chan", GetType(Integer), dcgIceInfo, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn(sIceJamOB, "Ice Jam OB", GetType(Integer), dcgIceInfo, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn(sIceJamFixedMann, "Ice Fix Mann", GetType(Integer), dcgIceInfo, DataColumnViewState.GrayedOut, False)
        '' Ice Params Single
        AddManagedAttributeColumn(sIceThicknessLeftOB, "Ice Thick L", GetType(Single), dcgIceInfo, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn(sIceThicknessChannel, "Ice Thick C", GetType(Single), dcgIceInfo, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn(sIceThicknessRightOB, "Ice Thick R", GetType(Single), dcgIceInfo, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn(sIceMannLeftOB, "Ice Mann L", GetType(Single), dcgIceInfo, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn(sIceMannChannel, "Ice Mann C", GetType(Single), dcgIceInfo, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn(sIceMannRightOB, "Ice Mann R", GetType(Single), dcgIceInfo, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn(sIceSpecificGravity, "Ice SG", GetType(Single), dcgIceInfo, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn(sIceFrictionAngle, "Ice FA", GetType(Single), dcgIceInfo, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn(sIcePorosity, sIcePorosity, GetType(Single), dcgIceInfo, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn(sIceK1, sIceK1, GetType(Single), dcgIceInfo, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn(sIceMaxMeanVel, "Ice MaxVel", GetType(Single), dcgIceInfo, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn(sIceCohesion, sIceCohesion, GetType(Single), dcgIceInfo, DataColumnViewState.GrayedOut, False)
        ' The default-centerline flag and the stationing offset sit outside any column group. The
        ' offset is shown grayed out and is the value that SetZeroBasedStationing and
        ' SetTrueStationing apply.
        AddManagedAttributeColumn(IsDefaultCenterline, IsDefaultCenterline, GetType(Boolean), Nothing, DataColumnViewState.Invisible, False)
        AddAttributeColumn(sStationOffset, GetType(Single), Nothing, DataColumnViewState.GrayedOut)

    End Sub

    ''' <summary>
    ''' Public entry point for binary serialization; the field order written by StreamInternal must
    ''' stay identical to the order read by the Shared Stream overload.
    ''' </summary>
    Public Sub Stream(bw As BinaryWriter)
        StreamInternal(bw)
    End Sub

    ''' <summary>
    ''' Writes the feature count, then for each feature its polyline, five strings, three reach
    ''' lengths, two bank stations, four levee values, six coefficients and six hydraulic-table
    ''' values. Profiles, Manning's n, ineffective areas, obstructions and ice data are not part of
    ''' the stream, so a round trip rebuilds the layer with empty profiles.
    ''' </summary>
    Private Sub StreamInternal(bw As BinaryWriter)
        bw.Write(FeatureCount)
        For n As Integer = 0 To FeatureCount - 1
            GetPolyline(n).Stream(bw)
            Pipe.WriteString(bw, GetRiverName(n))
            Pipe.WriteString(bw, GetReachName(n))
            Pipe.WriteString(bw, GetRiverStationName(n))

            Pipe.WriteString(bw, GetNodeName(n))
            Pipe.WriteString(bw, GetNodeDescription(n))

            bw.Write(GetLeftOverbankLength(n))
            bw.Write(GetChannelLength(n))
            bw.Write(GetRightOverbankLength(n))

            bw.Write(GetLeftBankStation(n))
            bw.Write(GetRightBankStation(n))

            bw.Write(GetLeftLevee(n))
            bw.Write(GetLeftLeveeElev(n))
            bw.Write(GetRightLevee(n))
            bw.Write(GetRightLeveeElev(n))

            bw.Write(GetContractionCoef(n))
            bw.Write(GetExpansionCoef(n))
            bw.Write(GetUnsteadyContractionCoef(n))
            bw.Write(GetUnsteadyExpansionCoef(n))
            bw.Write(GetMinorLossCoef(n))
            bw.Write(GetSkewCoef(n))

            bw.Write(GetHPVertSliceCount(n))
            bw.Write(GetHPStartElev(n))
            bw.Write(GetHPVertIncr(n))
            bw.Write(GetHPLOBSlices(n))
            bw.Write(GetHPChanSlices(n))
            bw.Write(GetHPROBSlices(n))
        Next
    End Sub

    Public Shared Function Stream(br As BinaryReader, geom As RASGeometry) As RASXS
        Return StreamInternal(br, geom)
    End Function

    ''' <summary>
    ''' Builds a new layer from a stream produced by StreamInternal, reading the fields in exactly
    ''' the written order. Table reloads and feature-change notifications are switched off while the
    ''' rows are filled, and the derived bank and levee objects are computed once, after the last
    ''' row.
    ''' </summary>
    Private Shared Function StreamInternal(br As BinaryReader, geom As RASGeometry) As RASXS
        Dim xs As New RASXS(geom)
        xs.InitializeEmptyFeatureTable()
        xs.SuppressTableReload(True)
        xs.SuppressFeatureChanged(True)
        Using Reloader As New FeatureTableReloadSuppressor(xs)
            ' The loop's upper bound is read from the stream once, when the loop starts, so the
            ' count is consumed before the first polyline. The setters then address row n, which
            ' relies on AddFeature placing the new feature at index n.
            For n As Integer = 0 To br.ReadInt32 - 1
                Dim pline As Polyline = RasMapperLib.Polyline.Stream(br)
                xs.AddFeature(pline)
                xs.SetRiverName(n, Pipe.ReadString(br))
                xs.SetReachName(n, Pipe.ReadString(br))
                xs.SetRiverStationName(n, Pipe.ReadString(br))

                xs.SetNodeName(n, Pipe.ReadString(br))
                xs.SetNodeDescription(n, Pipe.ReadString(br))

                xs.SetLeftOverbankLength(n, br.ReadSingle())
                xs.SetChannelLength(n, br.ReadSingle())
                xs.SetRightOverbankLength(n, br.ReadSingle())

                xs.SetLeftBankStation(n, br.ReadSingle())
                xs.SetRightBankStation(n, br.ReadSingle())

                xs.SetLeftLeveeStation(n, br.ReadSingle())
                xs.SetLeftLeveeElev(n, br.ReadSingle())
                xs.SetRightLeveeStation(n, br.ReadSingle())
                xs.SetRightLeveeElev(n, br.ReadSingle())

                xs.SetContractionCoef(n, br.ReadSingle())
                xs.SetExpansionCoef(n, br.ReadSingle())
                xs.SetUnsteadyContractionCoef(n, br.ReadSingle())
                xs.SetUnsteadyExpansionCoef(n, br.ReadSingle())
                xs.SetMinorLossCoef(n, br.ReadSingle())
                xs.SetSkewCoef(n, br.ReadSingle())

                xs.SetHPVertSliceCount(n, br.ReadInt32())
                xs.SetHPStartElev(n, br.ReadSingle())
                xs.SetHPVertIncr(n, br.ReadSingle())
                xs.SetHPLOBSlices(n, br.ReadInt32())
                xs.SetHPChanSlices(n, br.ReadInt32())
                xs.SetHPROBSlices(n, br.ReadInt32())

                ' The stream carries no station-elevation data, so each row gets an
                ' EmptyProfileInfo. The FirstStation and LastStation values used by the bank and
                ' levee processing then come from that placeholder.
                xs.SetProfileProperties(n, New EmptyProfileInfo)
            Next

            ' Banks must be processed before levees, because CreateLeveeProperties calls ComputeM,
            ' which reads the BankProperties object that ProcessBankStationData stores.
            xs.ProcessBankStationData()
            xs.ProcessLeveeProperties()
        End Using

        Return xs

    End Function

    ''' <summary>
    ''' Layer-specific plot options come first, followed by the base layer's options; all start
    ''' unchecked.
    ''' </summary>
    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim stplt As New List(Of PlotOption) From {
            New PlotOption("Bank Stations", "", False),
            New PlotOption(sPlotManningsNOption, "", False),
            New PlotOption(sPlotReachLengthsOption, "", False),
            New PlotOption(sPlotIneffectiveAreasOption, "", False),
            New PlotOption(sPlotBlockedObstructionsOption, "", False),
            New PlotOption(sPlotRValueOption, "", False)
        }
        stplt.AddRange(MyBase.GetStaticPlotOptions)
        Return stplt
    End Function

    ''' <summary>
    ''' Loads the layer from the geometry HDF file. When the Attributes dataset exists, the newer
    ''' layout is read: managed columns, then object columns, then the zero-based stationing shift.
    ''' Otherwise HDFLoadFeatureTable_503 reads the older per-dataset layout. A missing
    ''' cross-section group leaves the layer untouched.
    ''' </summary>
    Protected Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        If hr.ExistsAsGroup(HDFGroupName) = False Then Exit Sub

        ' Polylines are read first because every later step loops over FeatureCount and addresses
        ' rows that must already exist.
        HDF5Storage.ReadPolyFeatures(Me, hr, RASGeometry.HDFGroupCrossSections & "/Polyline", False, False)
        Const sH5AttributesPath As String = RASGeometry.HDFGroupCrossSections & "/Attributes"
        If hr.ExistsAsDataset(sH5AttributesPath) Then
            ReadManagedColumns(hr, sH5AttributesPath)

            ' These parameters only exist in RAS versions > 5.0.5
            Dim paramMannN As List(Of List(Of Point2D)) = HDF5Storage.ReadPointCollection(hr, "Geometry/Cross Sections/Manning's n")

            ' Point collections are assigned by position, so the n-th collection belongs to
            ' feature n; rows beyond the collection's count are not assigned.
            For n As Integer = 0 To paramMannN.Count - 1
                SetManningsN(n, New Point2DCollection(paramMannN(n)))
            Next

            ' Columns not stored in this layout get defaults: no rating-curve headwater check, and
            ' a zero stationing offset that stays zero for rows with no profile info.
            For n As Integer = 0 To FeatureCount() - 1
                SetRatingCurveHWCheck(n, False)
                SetStationingOffset(n, 0)
            Next

            ' Each call replaces one profile-info column for all rows; LoadProfileMetadataFromDisk
            ' decides what happens when the row count does not match.
            LoadProfileMetadataFromDisk(hr, HDFGroupStationElevation, AddressOf SetProfileProperties)
            LoadProfileMetadataFromDisk(hr, HDFGroupDeckLow, AddressOf SetDeckLowProperties)
            LoadProfileMetadataFromDisk(hr, HDFGroupDeckHigh, AddressOf SetDeckHighProperties)
            LoadProfileMetadataFromDisk(hr, HDFGroupRatingCurve, AddressOf SetRatingCurveProperties)
            LoadIneffectiveAreas(hr)
            LoadBlockedObstructions(hr)

            ' Apply offsets after loading profile
            For n As Integer = 0 To FeatureCount() - 1
                Dim pi As IProfileInfo = GetProfileProperties(n)
                If pi Is Nothing Then
                    SetStationingOffset(n, 0)
                Else
                    SetStationingOffset(n, -1.0F * pi.FirstStation)
                    Dim l As Single = GetLeftBankStation(n)
                    Dim r As Single = GetRightBankStation(n)
                    If Single.IsNaN(l) Then SetLeftBankStation(n, pi.FirstStation)
                    If Single.IsNaN(r) Then SetRightBankStation(n, pi.LastStation)
                End If
            Next n

            ' Applies the offsets set above to profiles, deck profiles, banks, levees, Manning's n
            ' and the block lists, then rebuilds the bank and levee properties.
            SetZeroBasedStationing()
        Else
            HDFLoadFeatureTable_503(hr)
        End If

        'Load attributes associated with fields not stored on disk
        For n As Integer = 0 To FeatureCount() - 1
            SetTrackTerrain(n, False)
            SetAutoUpdate(n, False)
        Next

    End Sub

    ''' <summary>
    ''' Reads the older layout, where each attribute group has its own dataset; the string arrays
    ''' name the table columns that receive the dataset's columns, in order. No stationing offset is
    ''' set on this path, so GetStationingOffset stays NaN and later save and restore calls leave
    ''' these stations unchanged. Deck, rating-curve, ineffective and obstruction data are not read
    ''' here.
    ''' </summary>
    Private Sub HDFLoadFeatureTable_503(hr As H5Reader)
        HDF5Storage.ReadStringColumn(Me, hr, "Geometry/Cross Sections/River Names", "River", Nothing)
        HDF5Storage.ReadStringColumn(Me, hr, "Geometry/Cross Sections/Reach Names", "Reach", Nothing)
        HDF5Storage.ReadStringColumn(Me, hr, "Geometry/Cross Sections/River Stations", "River Station", Nothing)
        HDF5Storage.ReadStringColumn(Me, hr, "Geometry/Cross Sections/Node Names", "Node Name", Nothing)
        HDF5Storage.ReadStringColumn(Me, hr, "Geometry/Cross Sections/Node Descriptions", "Node Descriptions", Nothing)
        HDF5Storage.ReadColumns(Me, hr, "Geometry/Cross Sections/Lengths", {sLengthLOB, sLengthChan, sLengthROB})
        HDF5Storage.ReadColumns(Me, hr, "Geometry/Cross Sections/Bank Stations", {sLBank, sRBank})
        HDF5Storage.ReadColumns(Me, hr, "Geometry/Cross Sections/Levees", {sLLevee, sLLeveeElev, sRLevee, sRLeveeElev})
        HDF5Storage.ReadColumns(Me, hr, "Geometry/Cross Sections/XS Coefficients", {sContractionCoef, sExpansionCoef, sUSFContractionCoef, sUSFExpansionCoef, sMinorLoss, sSkew})
        HDF5Storage.ReadStringColumn(Me, hr, "Geometry/Cross Sections/Friction Mode", sFrictionMode, Nothing)
        HDF5Storage.ReadColumns(Me, hr, "Geometry/Cross Sections/Ice Parameters (integer)", {sIceJamChannel, sIceJamOB, sIceJamFixedMann})
        HDF5Storage.ReadColumns(Me, hr, "Geometry/Cross Sections/Ice Parameters (single)",
                    {sIceThicknessLeftOB, sIceThicknessChannel, sIceThicknessRightOB, sIceMannLeftOB, sIceMannChannel, sIceMannRightOB,
                    sIceSpecificGravity, sIceFrictionAngle, sIcePorosity, sIceK1, sIceMaxMeanVel, sIceCohesion})

        'Find the correct Manning's n 
        'This parameter only exist in RAS version > 5.0.5 
        Dim pm As List(Of List(Of Point2D)) = HDF5Storage.ReadPointCollection(hr, "Geometry/Cross Sections/Manning's n")
        For n As Integer = 0 To pm.Count - 1
            SetManningsN(n, New Point2DCollection(pm(n)))
        Next

        ' Only the main station-elevation profile metadata is read in this layout; the bank and
        ' levee objects are then derived from the loaded columns.
        LoadProfileMetadataFromDisk(hr, HDFGroupStationElevation, AddressOf SetProfileProperties)

        ProcessBankStationData()
        ProcessLeveeProperties()
    End Sub

    ''' <summary>
    ''' Moves all station-valued data of each row into zero-based stationing by adding its offset.
    ''' Profile and deck infos receive the offset and apply it themselves, while bank and levee
    ''' stations, Manning's n points and block stations are changed in place. Rows whose offset is 0
    ''' or NaN are skipped. SetTrueStationing is the exact inverse, and HDFSaveFeatureTable relies
    ''' on the pair cancelling out.
    ''' </summary>
    Private Sub SetZeroBasedStationing()
        For n As Integer = 0 To FeatureCount() - 1
            Dim offset As Single = GetStationingOffset(n)
            If offset = 0 OrElse Single.IsNaN(offset) Then Continue For

            GetProfileProperties(n)?.SetStationingOffset(offset)
            GetDeckHighProperties(n)?.SetStationingOffset(offset)
            GetDeckLowProperties(n)?.SetStationingOffset(offset)

            SetLeftBankStation(n, GetLeftBankStation(n) + offset)
            SetRightBankStation(n, GetRightBankStation(n) + offset)
            SetLeftLeveeStation(n, GetLeftLevee(n) + offset)
            SetRightLeveeStation(n, GetRightLevee(n) + offset)

            Dim nfunc As Point2DCollection = GetManningsN(n)
            ' Translate shifts the stations (X) of the stored collection in place and leaves the n
            ' values alone; a row without Manning's n is skipped by the null-conditional call.
            nfunc?.Translate(offset, 0)

            ' Translate Ineffective Blocks:
            Dim ineff As List(Of IneffectiveBlock) = GetIneffectives(n)
            ' GetIneffectives returns the list object stored in the row, so editing its elements
            ' updates the row without calling SetIneffectives. IneffectiveBlock is a Structure, so
            ' each element is copied, shifted and written back by index; changing the copy alone
            ' would leave the list unchanged.
            If Not ineff.IsNullOrEmpty() Then
                For i As Integer = 0 To ineff.Count - 1
                    Dim ib As IneffectiveBlock = ineff(i)
                    ib.LeftStation += offset
                    ib.RightStation += offset
                    ineff(i) = ib
                Next
            End If

            ' Translate Obstructions:
            Dim obst As List(Of Obstruction) = GetObstructions(n)
            ' Obstruction is also a Structure, so the same copy, shift and write-back is needed.
            If Not obst.IsNullOrEmpty() Then
                For i As Integer = 0 To obst.Count - 1
                    Dim ob As Obstruction = obst(i)
                    ob.LeftStation += offset
                    ob.RightStation += offset
                    obst(i) = ob
                Next
            End If
        Next
        ' Bank properties cache polyline positions computed from stations, and levee M values
        ' depend on those banks, so both are rebuilt after the shift.
        ProcessBankStationData()
        ProcessLeveeProperties()
    End Sub

    ''' <summary>
    ''' Returns every row to true stationing before a save. All profile and deck infos get offset 0
    ''' unconditionally, and stored stations are shifted by minus the offset. The offset column
    ''' itself is kept, so SetZeroBasedStationing can reapply it afterwards. Example: an offset of
    ''' -120 turns an in-memory bank of 30 back into 150.
    ''' </summary>
    Private Sub SetTrueStationing()
        For n As Integer = 0 To FeatureCount() - 1
            GetProfileProperties(n)?.SetStationingOffset(0)
            GetDeckHighProperties(n)?.SetStationingOffset(0)
            GetDeckLowProperties(n)?.SetStationingOffset(0)

            Dim offset As Single = GetStationingOffset(n)
            If offset = 0 OrElse Single.IsNaN(offset) Then Continue For

            ' Negating the stored offset makes this loop undo exactly what SetZeroBasedStationing
            ' added.
            offset *= -1.0F

            SetLeftBankStation(n, GetLeftBankStation(n) + offset)
            SetRightBankStation(n, GetRightBankStation(n) + offset)
            SetLeftLeveeStation(n, GetLeftLevee(n) + offset)
            SetRightLeveeStation(n, GetRightLevee(n) + offset)

            Dim nfunc As Point2DCollection = GetManningsN(n)
            nfunc?.Translate(offset, 0)

            ' Translate Ineffective Blocks:
            Dim ineff As List(Of IneffectiveBlock) = GetIneffectives(n)
            If Not ineff.IsNullOrEmpty() Then
                For i As Integer = 0 To ineff.Count - 1
                    Dim ib As IneffectiveBlock = ineff(i)
                    ib.LeftStation += offset
                    ib.RightStation += offset
                    ineff(i) = ib
                Next
            End If

            ' Translate Obstructions:
            Dim obst As List(Of Obstruction) = GetObstructions(n)
            If Not obst.IsNullOrEmpty() Then
                For i As Integer = 0 To obst.Count - 1
                    Dim ob As Obstruction = obst(i)
                    ob.LeftStation += offset
                    ob.RightStation += offset
                    obst(i) = ob
                Next
            End If
        Next
        ProcessBankStationData()
        ProcessLeveeProperties()

    End Sub

    ''' <summary>
    ''' Reads per-row ineffective-area lists from an info dataset of (start index, count) rows and a
    ''' compound Blocks dataset. Nothing is loaded when either dataset is missing, when the info row
    ''' count differs from FeatureCount or its width is not 2, when all counts are zero, or when any
    ''' of the four expected fields is missing or has another element type.
    ''' </summary>
    Private Sub LoadIneffectiveAreas(hr As H5Reader)
        ' Read info (start index of block and block length)
        Dim ip1 As String = HDFGroupIneffectiveInfo, vp1 As String = HDFGroupIneffectiveValues
        If Not hr.ExistsAsDataset(ip1) OrElse Not hr.ExistsAsDataset(vp1) Then Exit Sub

        Dim info As Integer(,) = Nothing
        hr.ReadDataset(ip1, info)
        Dim cnt As Integer = FeatureCount()
        '' If info cnt fails, the cross sections are likely out of order here and the function will not return correct data:
        If Not info.GetLength(0) = cnt OrElse Not info.GetLength(1) = 2 Then
            Exit Sub
        End If
        ' A quick scan of the counts avoids reading the compound dataset when no row has any
        ' block.
        Dim empty As Boolean = True
        For n As Integer = 0 To cnt - 1
            If info(n, 1) > 0 Then
                empty = False
                Exit For
            End If
        Next
        If empty Then Exit Sub

        ' Read values
        Dim valAry As Dictionary(Of CompoundFieldDefinition, Array) = hr.ReadCompoundElements(vp1)

        Dim left() As Single = Nothing, right() As Single = Nothing, elev() As Single = Nothing, perm() As Boolean = Nothing
        ' Fields are matched by lower-cased name, so the stored field names may differ in case.
        ' TryCast yields Nothing if a field was stored with a different element type, which the
        ' check below treats as missing.
        For Each kvp As KeyValuePair(Of CompoundFieldDefinition, Array) In valAry
            If kvp.Key.Name.ToLower = "left sta" Then
                left = TryCast(kvp.Value, Single())
            ElseIf kvp.Key.Name.ToLower = "right sta" Then
                right = TryCast(kvp.Value, Single())
            ElseIf kvp.Key.Name.ToLower = "elevation" Then
                elev = TryCast(kvp.Value, Single())
            ElseIf kvp.Key.Name.ToLower = "permanent" Then
                perm = TryCast(kvp.Value, Boolean())
            End If
        Next

        If left Is Nothing OrElse right Is Nothing OrElse elev Is Nothing OrElse perm Is Nothing Then Exit Sub ' Missing a variable!

        ' Each row takes the slice start..start+count-1 of the flat arrays. Example: an info row
        ' (3, 2) builds its list from elements 3 and 4. Rows with count 0 keep whatever list they
        ' already had.
        For n As Integer = 0 To cnt - 1
            Dim start As Integer = info(n, 0)
            Dim l As Integer = info(n, 1)
            If l = 0 Then Continue For
            Dim block As New List(Of IneffectiveBlock)
            For i As Integer = start To start + l - 1
                block.Add(New IneffectiveBlock(left(i), right(i), elev(i), perm(i)))
            Next
            SetIneffectives(n, block)
        Next
    End Sub

    ''' <summary>
    ''' Same layout and early exits as LoadIneffectiveAreas, but with three fields (left station,
    ''' right station, elevation) and no permanent flag.
    ''' </summary>
    Private Sub LoadBlockedObstructions(hr As H5Reader)
        Dim ip1 As String = HDFGroupObstructionInfo, vp1 As String = HDFGroupObstructionValues
        If Not hr.ExistsAsDataset(ip1) OrElse Not hr.ExistsAsDataset(vp1) Then Exit Sub

        Dim info As Integer(,) = Nothing
        hr.ReadDataset(ip1, info)
        Dim cnt As Integer = FeatureCount()
        '' If info cnt fails, the cross sections are likely out of order here and the function will not return correct data:
        If Not info.GetLength(0) = cnt OrElse Not info.GetLength(1) = 2 Then
            Exit Sub
        End If
        Dim empty As Boolean = True
        For n As Integer = 0 To cnt - 1
            If info(n, 1) > 0 Then
                empty = False
                Exit For
            End If
        Next
        If empty Then Exit Sub

        Dim valAry As Dictionary(Of CompoundFieldDefinition, Array) = hr.ReadCompoundElements(vp1)

        Dim left() As Single = Nothing, right() As Single = Nothing, elev() As Single = Nothing
        For Each kvp As KeyValuePair(Of CompoundFieldDefinition, Array) In valAry
            If kvp.Key.Name.ToLower = "left sta" Then
                left = TryCast(kvp.Value, Single())
            ElseIf kvp.Key.Name.ToLower = "right sta" Then
                right = TryCast(kvp.Value, Single())
            ElseIf kvp.Key.Name.ToLower = "elevation" Then
                elev = TryCast(kvp.Value, Single())
            End If
        Next

        If left Is Nothing OrElse right Is Nothing OrElse elev Is Nothing Then Exit Sub ' Missing a variable!

        For n As Integer = 0 To cnt - 1
            Dim start As Integer = info(n, 0)
            Dim l As Integer = info(n, 1)
            If l = 0 Then Continue For
            Dim block As New List(Of Obstruction)
            For i As Integer = start To start + l - 1
                block.Add(New Obstruction(left(i), right(i), elev(i)))
            Next
            SetObstructions(n, block)
        Next
    End Sub

    ''' <summary>
    ''' Loads metadata directly from disk
    ''' </summary>
    Private Sub LoadProfileMetadataFromDisk(hr As H5Reader, hdfPrefix As String, setter As Action(Of Integer, IProfileInfo))
        ' Reads saved profile metadata for one HDF prefix and hands each item to the given column
        ' setter. If the count differs from FeatureCount, every row is first reset to
        ' EmptyProfileInfo, and then the first min(count, FeatureCount) rows are overwritten.
        ' Example: 5 features and 3 saved items leave rows 3 and 4 empty.
        Dim metadata As List(Of SavedProfileInfo) = HDF5Storage.ReadProfileMetadata(hr, hdfPrefix)

        If metadata.Count <> FeatureCount() Then
            For n As Integer = 0 To FeatureCount() - 1
                setter.Invoke(n, New EmptyProfileInfo)
            Next
        End If

        For n As Integer = 0 To Math.Min(metadata.Count, FeatureCount()) - 1
            setter.Invoke(n, metadata(n))
        Next

    End Sub


    ''' <summary>
    ''' Writes the whole layer under the cross-section group; a layer with no features deletes the
    ''' group instead. Polylines and managed columns are written first, then profiles, deck and
    ''' rating-curve profiles, block lists and Manning's n. The profile and Manning's n writers
    ''' replace in-memory column values (profiles with injected bank points, basic-mode Manning's n
    ''' with rebuilt breakpoints), and those replacements stay in the layer after the save.
    ''' </summary>
    Protected Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        If FeatureCount() = 0 Then
            hw.Delete(HDFGroupName)
            Exit Sub
        End If

        ' Stations must be true values while writing. SetZeroBasedStationing at the end puts them
        ' back; because it sits in the Finally block below, that restore always runs.
        SetTrueStationing()
        Try

            hw.CreateGroup(HDFGroupName)

            HDF5Storage.WritePolylineFeatures(Me, hw, RASGeometry.HDFGroupCrossSections & "/Polyline")
            WriteManagedColumns(hw, RASGeometry.HDFGroupCrossSections & "/Attributes")

            ' Profiles are written while stations are true values, so the bank stations injected
            ' from the columns line up with the profile points.
            SaveProfilesInjectBankStationPoints(hw)
            SaveProfileData(hw, HDFGroupDeckLow, DeckLowProfileProperties())
            SaveProfileData(hw, HDFGroupDeckHigh, DeckHighProfileProperties())
            SaveProfileData(hw, HDFGroupRatingCurve, RatingCurveProfileProperties())
            SaveIneffectiveAreas(hw)
            SaveBlockedObstructions(hw)

            ' Manning's n is written after the main profiles are updated, because the basic-mode
            ' breakpoints use the profile's first station.
            SaveManningsProfileData(hw)

        Finally
            SetZeroBasedStationing()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes any previous ineffective datasets, then flattens the blocks of all rows into
    ''' parallel arrays, with one (start index, count) info row per feature. Example: rows with 2, 0
    ''' and 1 blocks give info (0,2), (2,0), (2,1) and three records. With no blocks at all nothing
    ''' is written, so the deleted datasets stay absent and LoadIneffectiveAreas finds nothing to
    ''' read.
    ''' </summary>
    Private Sub SaveIneffectiveAreas(hw As H5Writer)
        Dim ip1 As String = HDFGroupIneffectiveInfo, vp1 As String = HDFGroupIneffectiveValues
        hw.Delete(ip1)
        hw.Delete(vp1)
        Dim info(FeatureCount() - 1, 1) As Integer
        Dim L As New List(Of Single), R As New List(Of Single), E As New List(Of Single), P As New List(Of Boolean)
        Dim i As Integer = 0
        For n As Integer = 0 To FeatureCount() - 1
            info(n, 0) = i
            Dim ineff As List(Of IneffectiveBlock) = GetIneffectives(n)
            If ineff.IsNullOrEmpty Then
                info(n, 1) = 0
            Else
                i += ineff.Count
                info(n, 1) = ineff.Count
                For x As Integer = 0 To ineff.Count - 1
                    Dim b As IneffectiveBlock = ineff(x)
                    L.Add(b.LeftStation)
                    R.Add(b.RightStation)
                    E.Add(b.Elevation)
                    P.Add(b.Permanent)
                Next
            End If
        Next
        If i = 0 Then Exit Sub ' Nothing to write!

        ' The field order defined here (left, right, elevation, permanent) matches the column
        ' indexes used by the CompoundWriter below; the loader finds the fields by name instead.
        Dim CmpValueStruct As New CompoundTypeDefinition
        CmpValueStruct.AddField(Of Single)("Left Sta")
        CmpValueStruct.AddField(Of Single)("Right Sta")
        CmpValueStruct.AddField(Of Single)("Elevation")
        CmpValueStruct.AddField(Of Boolean)("Permanent")

        hw.WriteArray(ip1, info)
        ' These attributes label the info columns and the row dimension for readers of the file.
        hw.WriteAttribute(ip1, "Column", {"Starting Index", "Count"})
        hw.WriteAttribute(ip1, "Row", sFeature)

        hw.Create1DCompoundDataset(vp1, 100, CmpValueStruct)

        Using cw As New CompoundWriter(hw, vp1, L.Count)
            cw.WriteColumn(Of Single)(0, L.ToArray())
            cw.WriteColumn(Of Single)(1, R.ToArray())
            cw.WriteColumn(Of Single)(2, E.ToArray())
            cw.WriteColumn(Of Boolean)(3, P.ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' Same flattening as SaveIneffectiveAreas, applied to obstructions with three fields; the info
    ''' dataset is written without the column and row label attributes.
    ''' </summary>
    Private Sub SaveBlockedObstructions(hw As H5Writer)
        Dim ip1 As String = HDFGroupObstructionInfo, vp1 As String = HDFGroupObstructionValues
        hw.Delete(ip1)
        hw.Delete(vp1)
        Dim info(FeatureCount() - 1, 1) As Integer
        Dim L As New List(Of Single), R As New List(Of Single), E As New List(Of Single)
        Dim i As Integer = 0
        For n As Integer = 0 To FeatureCount() - 1
            info(n, 0) = i
            Dim obs As List(Of Obstruction) = GetObstructions(n)
            If obs.IsNullOrEmpty Then
                info(n, 1) = 0
            Else
                i += obs.Count
                info(n, 1) = obs.Count
                For x As Integer = 0 To obs.Count - 1
                    Dim b As Obstruction = obs(x)
                    L.Add(b.LeftStation)
                    R.Add(b.RightStation)
                    E.Add(b.Elevation)
                Next
            End If
        Next
        If i = 0 Then Exit Sub ' Nothing to write!

        hw.WriteArray(ip1, info)
        Dim CmpValueStruct As New CompoundTypeDefinition
        CmpValueStruct.AddField(Of Single)("Left Sta")
        CmpValueStruct.AddField(Of Single)("Right Sta")
        CmpValueStruct.AddField(Of Single)("Elevation")

        hw.Create1DCompoundDataset(vp1, 100, CmpValueStruct)

        Using cw As New CompoundWriter(hw, vp1, L.Count)
            cw.WriteColumn(Of Single)(0, L.ToArray)
            cw.WriteColumn(Of Single)(1, R.ToArray)
            cw.WriteColumn(Of Single)(2, E.ToArray)
        End Using

    End Sub

    ''' <summary>
    ''' Gathers profile info for all XSs and profiles which should track terrain, and injects bank station points into the list of all profile info for output.
    ''' </summary>
    Private Sub SaveProfilesInjectBankStationPoints(hw As H5Writer)
        Dim elevInterpolatedTerrain As List(Of Profile) = Nothing
        Dim sw2 As Stopwatch = Stopwatch.StartNew

        Dim pfiAll As List(Of IProfileInfo) = ProfileProperties().ToList()

        elevInterpolatedTerrain = New List(Of Profile)

        ' Gather profiles with Track Terrain flag set
        Dim terrainIndicies As New List(Of Integer)
        Dim terrainPfis As New List(Of TerrainQueryProfileInfo)

        ' Profiles are collected in fid order, with Nothing placeholders for terrain-query rows,
        ' so the list index always equals the fid; the terrain-query rows are filled in later with
        ' one batch call.
        For fid As Integer = 0 To FeatureCount() - 1
            Dim profileInfo As IProfileInfo = GetProfileProperties(fid)
            Select Case True
                ' Select Case True runs the first Case whose expression is True, so this branch is
                ' taken only for terrain-query profile infos.
                Case TypeOf (profileInfo) Is TerrainQueryProfileInfo
                    Dim tqpi As TerrainQueryProfileInfo = TryCast(profileInfo, TerrainQueryProfileInfo)
                    elevInterpolatedTerrain.Add(Nothing)
                    terrainIndicies.Add(fid)
                    terrainPfis.Add(tqpi)
                Case Else
                    elevInterpolatedTerrain.Add(profileInfo.GetProfile())
            End Select
        Next

        ' If we found any profiles with the TrackTerrain flag set, we need to get them all in one batch.
        If terrainPfis.Count > 0 Then
            ' The batch result is in the same order as terrainPfis, and terrainIndicies maps each
            ' position back to its fid.
            Dim terrProfiles As List(Of Profile) = TerrainQueryProfileInfo.GetProfiles(terrainPfis, Geometry.Terrain)
            For n As Integer = 0 To terrainIndicies.Count - 1
                elevInterpolatedTerrain(terrainIndicies(n)) = terrProfiles(n)
            Next
        End If

        sw2.Stop()

        For n As Integer = 0 To elevInterpolatedTerrain.Count - 1
            Dim pf As Profile = elevInterpolatedTerrain(n)
            ' Missing or single-point profiles are stored as they are through SetProfile, which
            ' wraps them in an InMemoryProfileInfo.
            If pf Is Nothing OrElse pf.Count < 2 Then
                SetProfile(n, pf)
            Else
                Dim l As Single = GetLeftBankStation(n)
                Dim r As Single = GetRightBankStation(n)

                ' Bank points are injected only when both bank stations are numbers, the left bank
                ' is not negative and the right bank lies beyond the left; otherwise the row's
                ' profile info is left as it was.
                If Not Single.IsNaN(l) AndAlso Not Single.IsNaN(r) AndAlso Not l < 0 AndAlso Not r <= l AndAlso Not pf.IsNullOrEmpty() Then
                    Dim plen As Single = CSng(GetPolyline(n).Length)

                    ' If the right bank sits at the end of the cut line (within 0.1 of its
                    ' length), and the last profile point is within 1.0 of it but still beyond the
                    ' second-to-last point, the last point's station is snapped to the bank so no
                    ' near-duplicate point is added. Example: with length 500.05 and the bank at
                    ' 500.0, a last point at 499.6 after one at 480 becomes (500.0, same
                    ' elevation).
                    If Math.Abs(r - plen) < 0.1 AndAlso Math.Abs(pf.Last.X - r) < 1.0 AndAlso r > pf(pf.Count - 2).X Then
                        pf(pf.Count - 1) = New Point2D(r, pf(pf.Count - 1).Y)
                    End If

                    ' The scan finds where each bank would be inserted: the index of the first
                    ' point beyond it, or no insertion (index -1) if a point within 0.001 of it
                    ' comes first. The right bank is searched only once the left is resolved,
                    ' starting at that same point. Example: stations 0,10,20,30,40 with banks 15
                    ' and 30 give a left index of 2 and no right insert.
                    Dim leftStaFound As Boolean = False
                    Dim leftIndex As Integer = -1
                    Dim rightStaFound As Boolean = False
                    Dim rightIndex As Integer = -1
                    For idx As Integer = 0 To pf.Count - 1
                        Dim sta As Single = pf(idx).X
                        If Not leftStaFound Then
                            If Math.Abs(sta - l) < 0.001 Then
                                leftStaFound = True
                            ElseIf sta > l Then
                                leftIndex = idx
                                leftStaFound = True
                            End If
                        End If
                        If leftStaFound AndAlso Not rightStaFound Then
                            If Math.Abs(sta - r) < 0.001 Then
                                rightStaFound = True
                                Exit For
                            ElseIf sta > r Then
                                rightIndex = idx
                                rightStaFound = True
                                Exit For
                            End If
                        End If
                    Next

                    ' Insert bank stations into profile
                    If leftIndex > -1 Then pf.Insert(leftIndex, New Point2D(l, CSng(pf.InterpolateY(l))))
                    If rightIndex > -1 Then
                        If leftIndex > -1 Then rightIndex += 1
                        pf.Insert(rightIndex, New Point2D(r, CSng(pf.InterpolateY(r))))
                    End If

                    ' Save profile with injected bank stations for output
                    Dim pinfo As New InMemoryProfileInfo(pf)
                    SetProfileProperties(n, pinfo)
                End If
            End If
        Next

        ' Written in fid order as a station/elevation point collection; loading reads this prefix
        ' back through LoadProfileMetadataFromDisk.
        HDF5Storage.WritePointCollection(hw, HDFGroupStationElevation, elevInterpolatedTerrain, "Station", "Elevation")
    End Sub

    ''' <summary>
    ''' Writes one profile-info column as a point collection, with rows that have no info
    ''' contributing Nothing. The dataset is written only when at least one row has a non-empty
    ''' profile; otherwise any existing dataset under that prefix is left as it was.
    ''' </summary>
    Private Sub SaveProfileData(hw As H5Writer, hdfDatasetPrefix As String, profileInfo As IEnumerable(Of IProfileInfo))
        Try
            Dim profiles As List(Of Profile) = profileInfo.Select(Function(pinfo) pinfo?.GetProfile()).ToList()

            If profiles.Any(Function(p) p IsNot Nothing AndAlso p.Count > 0) Then
                HDF5Storage.WritePointCollection(hw, hdfDatasetPrefix, profiles, "X", "Y")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Builds the Manning's n collection written for each row. In basic mode, the first three
    ''' stored n values are read as left overbank, channel and right overbank, and a missing channel
    ''' or right value repeats the one before it. They become breakpoints at the profile's first
    ''' station (0 with no profile), the left bank and the right bank. Example: n values 0.06 and
    ''' 0.035, banks 40 and 100, profile starting at 0 give (0,0.06), (40,0.035), (100,0.035). Other
    ''' modes are written as stored.
    ''' </summary>
    Private Sub SaveManningsProfileData(hw As H5Writer)
        Dim results As New List(Of List(Of Point2D))

        ' Organize the data and save to disk
        For n As Integer = 0 To FeatureCount() - 1
            Select Case GetFrictionMode(n)
                Case sBasicMannFricMode
                    Dim mannData As List(Of Point2D) = GetManningsN(n)
                    If mannData.IsNullOrEmpty() Then
                        results.Add(Nothing)
                        Continue For
                    End If
                    Dim leftN As Single = mannData(0).Y
                    Dim channelN As Single
                    If mannData.Count >= 2 Then
                        channelN = mannData(1).Y
                    Else
                        channelN = leftN
                    End If
                    Dim rightN As Single
                    If mannData.Count >= 3 Then
                        rightN = mannData(2).Y
                    Else
                        rightN = channelN
                    End If
                    Dim lst As New List(Of Point2D)
                    Dim prf As Profile = GetProfile(n)
                    If prf.IsNullOrEmpty() Then
                        lst.Add(New Point2D(0, leftN))
                        lst.Add(New Point2D(GetLeftBankStation(n), channelN))
                        lst.Add(New Point2D(GetRightBankStation(n), rightN))
                    Else
                        lst.Add(New Point2D(prf.First.X, leftN))
                        lst.Add(New Point2D(GetLeftBankStation(n), channelN))
                        lst.Add(New Point2D(GetRightBankStation(n), rightN))
                    End If
                    results.Add(lst)

                    ' The rebuilt breakpoints replace the row's Manning's n. They are in true
                    ' stations at this point and are shifted back by SetZeroBasedStationing when
                    ' the save finishes.
                    SetManningsN(n, New Point2DCollection(lst))
                Case sHorizontalMannFricMode
                    results.Add(GetManningsN(n))
                Case Else ' "Richardson/Yen Mann n Modification"
                    results.Add(GetManningsN(n))
            End Select
        Next

        ' Save to disk
        HDF5Storage.WritePointCollection(hw, "Geometry/Cross Sections/Manning's n", results, "Station", "Mann n")
    End Sub

    ''' <summary>
    ''' Newly added features get their defaults in ascending fid order, after the base class has
    ''' handled the change; other change types need no extra work here.
    ''' </summary>
    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)

        For Each fid As Integer In args.FeatureIndicesChanged.OrderBy(Function(a) a)
            If args.ChangeType = FeatureChangedType.FeatureAdded Then
                SetupNewCrossSection(fid)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Sets the defaults for a freshly added section. The terrain profile is attached first because
    ''' bank properties need the profile's first and last stations to place the banks along the cut
    ''' line, and levee properties need those bank properties for their M values.
    ''' </summary>
    Private Sub SetupNewCrossSection(xsid As Integer)
        SetProfileTrackTerrain(xsid)
        SetBankStations(xsid, CreateBankStationPropertiesFromRow(xsid))
        ResetLeveeProperties(xsid)

        SetTrackTerrain(xsid, True)
        SetAutoUpdate(xsid, True)
        ' Default coefficients: 0.1 for steady contraction, 0.3 for steady expansion and 0 for
        ' both unsteady coefficients; the row also gets basic Manning's n mode and five slices in
        ' each of the left, channel and right subdivisions.
        SetContractionCoef(xsid, CSng(0.1))
        SetExpansionCoef(xsid, CSng(0.3))
        SetUnsteadyContractionCoef(xsid, CSng(0.0))
        SetUnsteadyExpansionCoef(xsid, CSng(0.0))
        SetDeckPreissman(xsid, CBool(False))
        SetRatingCurveHWCheck(xsid, CBool(False))
        SetFrictionMode(xsid, sBasicMannFricMode)
        SetHPLOBSlices(xsid, 5)
        SetHPChanSlices(xsid, 5)
        SetHPROBSlices(xsid, 5)
    End Sub

    ''' <summary>
    ''' Rebuilds the BankProperties tagalong column from the left and right bank stations
    ''' </summary>
    Private Sub ProcessBankStationData()
        ' Column indexes are looked up once and reused for every row.
        Dim dt As DataTable = FeatureTable()
        Dim lBankColIdx As Integer = dt.Columns.IndexOf(sLBank)
        Dim rBankColIdx As Integer = dt.Columns.IndexOf(sRBank)
        For n As Integer = 0 To dt.Rows.Count - 1
            SetBankPropertiesInternal(n, CreateBankStationPropertiesFromRow(n, dt.Rows(n), lBankColIdx, rBankColIdx))
        Next
    End Sub

    Private Function CreateBankStationPropertiesFromRow(xsid As Integer) As BankProperties
        Dim dt As DataTable = FeatureTable()
        Dim lBankColIdx As Integer = dt.Columns.IndexOf(sLBank)
        Dim rBankColIdx As Integer = dt.Columns.IndexOf(sRBank)
        Return CreateBankStationPropertiesFromRow(xsid, dt.Rows(xsid), lBankColIdx, rBankColIdx)
    End Function

    ''' <summary>
    ''' Reads the left and right bank cells of the given row by column index as Singles and builds
    ''' the bank properties from them.
    ''' </summary>
    Private Function CreateBankStationPropertiesFromRow(xsid As Integer, row As DataRow, lBankCol As Integer, rBankCol As Integer) As BankProperties
        Dim leftSta As Single = Utilities.Form.DataRowItemToSingle(row, lBankCol, 0)
        Dim rightSta As Single = Utilities.Form.DataRowItemToSingle(row, rBankCol, 0)

        Return CreateBankStationProperties(xsid, leftSta, rightSta)
    End Function

    ''' <summary>
    ''' Places each bank on the cut line by its fraction of the profile's station span. A NaN
    ''' fraction (no bank, or a zero or negative span) falls back to the first or last point of the
    ''' line. Example: stations 0 to 200 with a left bank at 50 give a fraction of 0.25, so the bank
    ''' point is a quarter of the way along. With no polyline, empty properties are returned.
    ''' </summary>
    Private Function CreateBankStationProperties(xsid As Integer, leftSta As Single, rightSta As Single) As BankProperties
        Dim pline As Polyline = GetPolyline(xsid)

        If pline Is Nothing Then Return RasMapperLib.BankProperties.Empty()

        Dim leftBnkFract As Single = ComputeFraction(xsid, leftSta)
        Dim leftPolyPt As PointOnPolyline
        If Single.IsNaN(leftBnkFract) OrElse Double.IsNaN(leftBnkFract) Then
            leftPolyPt = pline.FirstPointOnPolyline()
        Else
            leftPolyPt = pline.PointAtFraction(leftBnkFract)
        End If

        Dim rightBnkFract As Single = ComputeFraction(xsid, rightSta)
        Dim rightPolyPt As PointOnPolyline
        If Single.IsNaN(rightBnkFract) OrElse Double.IsNaN(rightBnkFract) Then
            rightPolyPt = pline.LastPointOnPolyline()
        Else
            rightPolyPt = pline.PointAtFraction(rightBnkFract)
        End If

        Return New BankProperties(leftSta, leftBnkFract, leftPolyPt, rightSta, rightBnkFract, rightPolyPt)
    End Function

    ''' <summary>
    ''' Fills the centerline station of each row's bank properties where the cut line crosses
    ''' exactly one river line. The value is the crossing's distance along the cut line plus the
    ''' profile's first station, stored only when it lies strictly between the banks. Example: first
    ''' station 0, a crossing 80 along the line and banks at 50 and 120 give a centerline of 80; a
    ''' crossing at 130 is ignored.
    ''' </summary>
    Public Sub EnsureBanklineCenterStationValues()
        For xsid As Integer = 0 To FeatureCount() - 1
            Dim bp As BankProperties = GetBankProperties(xsid)
            Dim leftSta As Single = bp.LeftBankStation
            Dim rightSta As Single = bp.RightBankStation
            Dim riverlines As List(Of PolylineIntersection) = Geometry.XSIntersectRiver(xsid)
            If riverlines.Count = 1 Then
                Dim pint As PolylineIntersection = riverlines.First()
                Dim centerSta As Single = CSng(GetProfileProperties(xsid).FirstStation + GetPolyline(xsid).DistanceAlong(pint.BPointOnPolyline))

                If centerSta > leftSta AndAlso centerSta < rightSta Then
                    bp.CenterlineStation = centerSta
                    SetBankPropertiesInternal(xsid, bp)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Pre-computes M location for Levees
    ''' </summary>
    Private Sub ProcessLeveeProperties()
        ' Levee properties are recreated rather than updated, so each row reflects its current
        ' levee columns and bank properties.
        For n As Integer = 0 To FeatureCount - 1
            ResetLeveeProperties(n)
        Next
    End Sub

    ''' <summary>
    ''' Adds the bank stations and the profile station extents to the base hash, so moving a bank or
    ''' changing a profile's extent changes the hash even if the polyline is unchanged.
    ''' </summary>
    Public Overrides Sub MD5HashAppend(hash As Utilities.Hash)
        MyBase.MD5HashAppend(hash)
        hash.Add(BankProperties().Select(Function(bs) bs.LeftBankStation).ToArray())
        hash.Add(BankProperties().Select(Function(bs) bs.RightBankStation).ToArray())
        hash.Add(ProfileProperties().Select(Function(pp) pp.FirstStation).ToArray())
        hash.Add(ProfileProperties().Select(Function(pp) pp.LastStation).ToArray())
    End Sub


    ''' <summary>
    ''' Computes the fraction of the station along the cross section
    ''' </summary>
    Private Function ComputeFraction(xsID As Integer, station As Single) As Single
        ' Returns NaN for a NaN station or for a span of zero or less. The result is not clamped,
        ' so a station outside the profile gives a value below 0 or above 1. Example: stations 100
        ' to 300 and station 150 give 0.25.
        If Single.IsNaN(station) Then Return Single.NaN

        Dim firstSta As Single = FirstStation(xsID)
        Dim stationSpan As Single = LastStation(xsID) - firstSta

        If stationSpan <= 0 Then Return Single.NaN

        Return (station - firstSta) / stationSpan
    End Function

    ''' <summary>
    ''' Returns the map point at a station's fraction along the cut line, or Nothing when the
    ''' feature has no polyline.
    ''' </summary>
    Public Function PointOnCutline(xsID As Integer, station As Single) As Point
        Dim frac As Single = ComputeFraction(xsID, station)
        Dim pline As Polyline = GetPolyline(xsID)

        If pline Is Nothing Then Return Nothing

        Return New Point(pline.PointAtFraction(frac).PointM)
    End Function


    ''' <summary>
    ''' Computes the overall fraction
    ''' </summary>
    ''' <remarks>M will be between -2 and 2</remarks>
    Public Function ComputeM(xsID As Integer, station As Single) As Single
        ' Maps a station onto a piecewise-linear M scale: first station -2, left bank -1, right
        ' bank 1, last station 2, so the channel spans two units and each overbank spans one.
        ' Example: first 0, banks 40 and 100, last 200; station 20 gives -1.5, 70 gives 0 and 150
        ' gives 1.5.
        Dim bp As BankProperties = GetBankProperties(xsID)
        Dim firstSta As Single = FirstStation(xsID)
        Dim lastSta As Single = LastStation(xsID)

        If station <= firstSta Then
            Return -2
        ElseIf station < bp.LeftBankStation Then
            Return -2 + (station - firstSta) / (bp.LeftBankStation - firstSta)
        ElseIf station < bp.RightBankStation Then
            Return -1 + 2 * (station - bp.LeftBankStation) / (bp.RightBankStation - bp.LeftBankStation)
        ElseIf station < lastSta Then
            Return 1 + (station - bp.RightBankStation) / (lastSta - bp.RightBankStation)
        Else
            Return 2
        End If

    End Function

    ''' <summary>
    ''' Scales a fraction by the profile's station span, so the result is measured from the first
    ''' station rather than being an absolute station. Example: stations 100 to 300 and a fraction
    ''' of 0.25 give 50. Returns NaN when the row has no profile info.
    ''' </summary>
    Public Function ComputeXSStationFromFraction(xsID As Integer, frac As Single) As Single
        Dim pi As IProfileInfo = GetProfileProperties(xsID)
        If pi Is Nothing Then Return Single.NaN

        Return frac * (pi.LastStation - pi.FirstStation)
    End Function

    ''' <summary>
    ''' Returns, for each row, the running sum of channel lengths from that row down to the last row
    ''' of its river/reach block. The last row of each block gets 0, and each earlier row adds its
    ''' own channel length to the total of the row after it. Example: rows 4, 5 and 6 with channel
    ''' lengths 100, 150 and anything give 250, 150 and 0. The blocks come from first and last row
    ''' indexes, so the rows of a reach are taken to be contiguous.
    ''' </summary>
    Public Function ComputeXSStation() As Single()
        If _riverReachXSData Is Nothing Then ComputeRiverReachXSData(Me.FeatureTable())
        Dim xsLocal(FeatureCount - 1) As Single

        For Each kvp As KeyValuePair(Of String, RiverReachXSData) In _riverReachXSData
            Dim data As RiverReachXSData = kvp.Value

            ' building up the dictionary using the data already stored in
            ' _riverReachXSData.  This should be much faster.
            Dim total As Single = 0
            For xsIDx As Integer = data.LastXS - 1 To data.FirstXS Step -1
                Dim clen As Single = GetChannelLength(xsIDx)
                total += clen
                xsLocal(xsIDx) = total
            Next
        Next
        Return xsLocal

    End Function

    ''' <summary>
    ''' Inverse of ComputeM: maps an M value back to a station on the same piecewise-linear scale.
    ''' Example with first 0, banks 40 and 100, last 200: M 0 gives 70 and M 1.5 gives 150, and
    ''' values at or beyond ±2 clamp to the profile ends.
    ''' </summary>
    Public Function ComputeStation(xsID As Integer, m As Single) As Single
        Dim pi As IProfileInfo = GetProfileProperties(xsID)
        Dim pFirstStation As Single = pi.FirstStation
        Dim pLastStation As Single = pi.LastStation
        Dim bp As BankProperties = GetBankProperties(xsID)

        If m <= -2 Then
            Return pFirstStation
        ElseIf m < -1 Then
            Return pFirstStation + (bp.LeftBankStation - pFirstStation) * (2 + m)
        ElseIf m < 1 Then
            Return bp.LeftBankStation + (bp.RightBankStation - bp.LeftBankStation) * (m + 1) * 0.5F
        ElseIf m < 2 Then
            Return bp.RightBankStation + (pLastStation - bp.RightBankStation) * (m - 1)
        Else
            Return pLastStation
        End If

    End Function

    ''' <summary>
    ''' Same as ComputeStation, except that M 0 lands on the stored centerline station rather than
    ''' midway between the banks, so each half of the channel gets its own unit. Example: banks at
    ''' 40 and 100 with the centerline at 80 give 60 for M -0.5 and 90 for M 0.5.
    ''' </summary>
    Public Function ComputeStationWithCenterlineZeroValue(xsID As Integer, m As Single) As Single
        Dim pi As IProfileInfo = GetProfileProperties(xsID)
        Dim pFirstStation As Single = pi.FirstStation
        Dim pLastStation As Single = pi.LastStation
        Dim bp As BankProperties = GetBankProperties(xsID)

        If m <= -2 Then
            Return pFirstStation
        ElseIf m < -1 Then
            Return pFirstStation + (bp.LeftBankStation - pFirstStation) * (2 + m)
        ElseIf m < 0 Then
            Return bp.LeftBankStation + (bp.CenterlineStation - bp.LeftBankStation) * (m + 1)
        ElseIf m < 1 Then
            Return bp.CenterlineStation + (bp.RightBankStation - bp.CenterlineStation) * m
        ElseIf m < 2 Then
            Return bp.RightBankStation + (pLastStation - bp.RightBankStation) * (m - 1)
        Else
            Return pLastStation
        End If

    End Function

    ''' <summary>
    ''' Returns a closure with the ComputeStation mapping whose profile and bank values are captured
    ''' now. Repeated calls avoid row lookups, but they do not see later edits to the row.
    ''' </summary>
    Public Function GetStationComputer(xsID As Integer) As Func(Of Single, Single)
        Dim pi As IProfileInfo = GetProfileProperties(xsID)
        Dim firstSta As Single = pi.FirstStation
        Dim lastSta As Single = pi.LastStation
        Dim bp As BankProperties = GetBankProperties(xsID)
        Dim leftBank As Single = bp.LeftBankStation
        Dim rightBank As Single = bp.RightBankStation
        Dim lobReachLength As Single = leftBank - firstSta
        Dim chMDelta As Single = (rightBank - leftBank) * 0.5F
        Dim lobLengthM As Single = lastSta - rightBank

        Return Function(m As Single) As Single
                   Dim si As Single

                   If m <= -2 Then
                       si = firstSta
                   ElseIf m < -1 Then
                       si = firstSta + lobReachLength * (2 + m)
                   ElseIf m < 1 Then
                       si = leftBank + chMDelta * (m + 1)
                   ElseIf m < 2 Then
                       si = rightBank + lobLengthM * (m - 1)
                   Else
                       si = lastSta
                   End If

                   Return si
               End Function
    End Function

    ''' <summary>
    ''' Returns the lowest elevation among profile points whose station lies between the banks,
    ''' inclusive. The scan stops at the first point beyond the right bank, so it expects stations
    ''' in ascending order, and it returns Single.MaxValue when no point lies in the channel.
    ''' </summary>
    Public Function GetMinChannelElevation(xs As Integer) As Single
        Dim pf As Profile = GetProfile(xs)
        Dim bp As BankProperties = GetBankProperties(xs)
        Dim leftBank As Single = bp.LeftBankStation
        Dim rightBank As Single = bp.RightBankStation
        Dim minElev As Single = Single.MaxValue
        For i As Integer = 0 To pf.Count - 1
            Dim p2d As Point2D = pf(i)
            If p2d.X < leftBank Then
                Continue For
            ElseIf p2d.X > rightBank Then
                Exit For
            Else
                minElev = Math.Min(minElev, p2d.Y)
            End If
        Next
        Return minElev
    End Function

    ''' <summary>
    ''' Decides orientation from the single crossing between the feature and a river line, using the
    ''' sign of the cross product between the river segment there and the start of the feature's
    ''' crossing segment. A negative value returns True. Zero, a positive value, or any number of
    ''' crossings other than one returns False. The generic constraint lets other river-related
    ''' layers use the same test.
    ''' </summary>
    Public Shared Function IsBackwards(Of T As {PolylineFeatureLayer, IHasRRRSLayer, IGeometryLayer})(layer As T, xsid As Integer) As Boolean
        Dim puXSs As List(Of PolylineIntersection) = layer.Geometry.UnknownIntersectRiver(layer, xsid)
        If puXSs.Count <> 1 Then Return False
        Dim puXS As PolylineIntersection = puXSs.First()
        Dim river As Polyline = layer.Geometry.River.GetPolyline(puXS.APolylineIndex)
        Dim xs As Polyline = layer.GetPolyline(puXS.BPolylineIndex)
        Dim riverSeg As SegmentM = river.Segment(puXS.APointOnPolyline.SegmentIndex)
        Dim xsSeg As SegmentM = xs.Segment(puXS.BPointOnPolyline.SegmentIndex)
        If Utilities.Vector.CrossProduct(riverSeg.A, riverSeg.B, xsSeg.A) >= 0 Then
            '' Returns false if Cross Product is zero (may rarely happen)
            Return False
        Else
            Return True
        End If
    End Function

    Public Enum GenerateExportMode
        XSIntersections
        XSLevees
        XSIneffective
        XSBlockedObstructions
    End Enum

    ''' <summary>
    ''' Adds the feature to another layer and copies the river, reach and river station cells from
    ''' the cross-section row, so both layers need those columns.
    ''' </summary>
    Private Sub GenerateExportLayerAddFeature(layer As FeatureLayer, feature As Feature, xsrow As DataRow)
        Dim row As DataRow = layer.AddFeature(feature)
        row("River") = xsrow("River")
        row("Reach") = xsrow("Reach")
        row("River Station") = xsrow("River Station")
    End Sub


    ''' <summary>
    ''' First and last row index and row count of one river/reach, as found by
    ''' ComputeRiverReachXSData.
    ''' </summary>
    Public Structure RiverReachXSData
        Public FirstXS As Integer
        Public LastXS As Integer
        Public Count As Integer
    End Structure

    ''' <summary>
    ''' Scans the rows in order. The first row seen for a river/reach sets FirstXS, and each later
    ''' row updates LastXS and increments Count. FirstXS..LastXS is therefore a range of row
    ''' indexes, which holds only that reach's rows when the table groups them together.
    ''' </summary>
    Private Sub ComputeRiverReachXSData(dt As DataTable)
        _riverReachXSData = New Dictionary(Of String, RiverReachXSData)
        For n As Integer = 0 To dt.Rows.Count - 1
            Dim rval As String = GetRiverName(n)
            Dim reval As String = GetReachName(n)
            Dim idx As String = rval + reval
            If _riverReachXSData.ContainsKey(idx) Then
                Dim rrdata As RiverReachXSData = _riverReachXSData(idx)
                rrdata.Count += 1
                rrdata.LastXS = n
                _riverReachXSData(idx) = rrdata
            Else
                Dim rrdata As New RiverReachXSData
                rrdata.FirstXS = n
                rrdata.LastXS = n
                rrdata.Count = 1
                _riverReachXSData(idx) = rrdata
            End If
        Next
    End Sub

    ''' <summary>
    ''' Looks up the cached block for a river and reach, building the cache on first use; an unknown
    ''' pair throws rather than returning an empty block.
    ''' </summary>
    Public Function GetRiverReachXSData(river As String, reach As String) As RiverReachXSData
        If _riverReachXSData Is Nothing Then ComputeRiverReachXSData(FeatureTable)
        Dim idx As String = river + reach
        Dim rrdata As RiverReachXSData
        If _riverReachXSData.TryGetValue(idx, rrdata) Then
            Return rrdata
        Else
            Throw New Exception("River: '" + river + "' Reach: '" + reach + "' not found in the XS layer.")
        End If
    End Function

    Public Structure XSRiverStations
        Public fid As Integer
        Public computedRS As Double
        Public roundedRS As String

    End Structure

    ''' <summary>
    ''' Recomputes river, reach and station for every row. User stationing is prepared for all rows
    ''' first, which also creates the river map when none was passed in. Rows are processed in
    ''' ascending computed station, and each call writes its rounded station back into the river
    ''' map, so later rows are rounded against the updated neighbour values.
    ''' </summary>
    Public Sub ComputeSetRRRSAll(Optional ByRef rivMap As Mapping.RiverMap = Nothing)
        Dim ucs As Dictionary(Of String, UserStationingComputer) = Me.GetMappedUserStationing(Enumerable.Range(0, FeatureCount).ToList(), rivMap)
        Using New WaitCursor(SharedData.RasMapper)
            SharedData.ReportMessage("Computing River Stations...", False, False)
            If rivMap Is Nothing Then rivMap = Geometry.CreateRiverMap(True)
            Dim sortedList As List(Of Mapping.RiverMap.CrossSection) = (From it In rivMap.CrossSections Order By it.RiverStationComputed_WithRMM()).ToList()
            For Each xs As Mapping.RiverMap.CrossSection In sortedList
                Dim customStationing As UserStationingComputer = Nothing
                ucs.TryGetValue(GetRiverName(xs.ID), customStationing)
                ComputeSetRRRSInternal(xs.ID, False, customStationing, rivMap)
            Next
            SharedData.ReportMessage("Computing River Stations... done", True, False)
        End Using

    End Sub

    ''' <summary>
    ''' Recomputes the rows in fid order but passes True, so rows whose river and reach names
    ''' already match their crossing are left alone.
    ''' </summary>
    Public Sub ComputeSetRRRSAllIfReachChanges(Optional ByRef rivMap As Mapping.RiverMap = Nothing)
        Dim ucs As Dictionary(Of String, UserStationingComputer) = Me.GetMappedUserStationing(Enumerable.Range(0, FeatureCount).ToList(), rivMap)
        For newFID As Integer = 0 To FeatureCount - 1
            Dim customStationing As UserStationingComputer = Nothing
            ucs.TryGetValue(GetRiverName(newFID), customStationing)
            ComputeSetRRRSInternal(newFID, True, customStationing, rivMap)
        Next
    End Sub

    ''' <summary>
    ''' Single-row form: user stationing is built around this one row's neighbours before the row is
    ''' computed.
    ''' </summary>
    Public Sub ComputeSetRRRS(fID As Integer, Optional ByRef rivMap As Mapping.RiverMap = Nothing)
        Dim ucs As Dictionary(Of String, RasMapperLib.UserStationingComputer) = Me.GetMappedUserStationing(New Integer() {fID}, rivMap)
        Dim customStationing As UserStationingComputer = Nothing
        ucs.TryGetValue(GetRiverName(fID), customStationing)

        ComputeSetRRRSInternal(fID, False, customStationing, rivMap)
    End Sub

    ''' <summary>
    ''' Multi-row form: user stationing is built once for the whole set, anchored on unchanged
    ''' neighbours, and then each row is computed in the order given.
    ''' </summary>
    Public Sub ComputeSetRRRS(fIDs As IList(Of Integer), Optional ByRef rivMap As Mapping.RiverMap = Nothing)
        Dim ucs As Dictionary(Of String, RasMapperLib.UserStationingComputer) = GetMappedUserStationing(fIDs, rivMap)
        For Each fID As Integer In fIDs
            Dim customStationing As UserStationingComputer = Nothing
            ucs.TryGetValue(GetRiverName(fID), customStationing)

            ComputeSetRRRSInternal(fID, False, customStationing, rivMap)
        Next fID
    End Sub

    ''' <summary>
    ''' Computes a unit vector perpendicular to each row's left-to-right bank segment and writes the
    ''' vectors as an N×2 Single array into the layer's own HDF file. An empty layer writes nothing,
    ''' and the shown code returns True in both cases.
    ''' </summary>
    Public Function CompleteForComputations(Optional prog As ProgressReporter = Nothing) As Boolean
        Dim ncs As Integer = FeatureCount()

        If ncs = 0 Then Return True

        'Compute orthogonal vectors
        Dim orths(ncs - 1, 1) As Single
        For i As Integer = 0 To ncs - 1
            Dim vec As PointM = ComputeOrthogonalVector(i)
            orths(i, 0) = CSng(vec.X)
            orths(i, 1) = CSng(vec.Y)
        Next

        ' write to the HDF of the project
        Using hw As New H5Writer(SourceFilename)
            Dim orthPath As String = RASGeometry.HDFGroupCrossSections + "/Orthogonal Vectors"
            hw.WriteArray(orthPath, orths)
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Perpendicular unit vector of the segment from the left bank point to the right bank point;
    ''' it is undefined when either point is undefined.
    ''' </summary>
    Public Function ComputeOrthogonalVector(xsid As Integer) As PointM
        Dim left As PointM = GetLeftBankPoint(xsid)
        Dim right As PointM = GetRightBankPoint(xsid)

        If left.IsUndefined Then Return PointM.Undefined()
        If right.IsUndefined Then Return PointM.Undefined()
        Dim seg As New SegmentM(left, right)
        Return seg.PerpendicularUnitVector()
    End Function

    ''' <summary>
    ''' The bank station is used directly as a distance along the cut line from its start. The point
    ''' is undefined for a missing polyline or one with fewer than two vertices.
    ''' </summary>
    Public Function GetLeftBankPoint(xsid As Integer) As PointM
        Dim leftBank As Double = GetLeftBankStation(xsid)
        Dim pline As Polyline = GetPolyline(xsid)

        If pline Is Nothing OrElse pline.Count < 2 Then Return PointM.Undefined()
        Return pline.PointAtDistance(leftBank).PointM()
    End Function
    Public Function GetRightBankPoint(xsid As Integer) As PointM
        Dim rightBank As Double = GetRightBankStation(xsid)
        Dim pline As Polyline = GetPolyline(xsid)

        If pline Is Nothing OrElse pline.Count < 2 Then Return PointM.Undefined()
        Return pline.PointAtDistance(rightBank).PointM()
    End Function

    ''' <summary>
    ''' Builds one UserStationingComputer per river that has changing rows. For each changing row,
    ''' its upstream and downstream neighbours that are not changing themselves become anchors,
    ''' given as (distance from the start of the river's combined line, user river station).
    ''' Example: a neighbour 300 from the end of a 1000-long river gives (700, its station). Rivers
    ''' without changing rows get no entry; callers then pass Nothing, and ComputeSetRRRSInternal
    ''' builds stationing from the immediate neighbours.
    ''' </summary>
    Friend Function GetMappedUserStationing(xsIDsChanging As IList(Of Integer), Optional ByRef rivMap As Mapping.RiverMap = Nothing) As Dictionary(Of String, UserStationingComputer)
        If rivMap Is Nothing Then rivMap = Geometry.CreateRiverMap(True)

        Dim changingXSIDs As New HashSet(Of Integer)
        For Each fid As Integer In xsIDsChanging
            changingXSIDs.Add(fid)
        Next

        Dim cxsByRiver As New Dictionary(Of RasMapperLib.Mapping.RiverMap.River, HashSet(Of Integer))
        For Each river As RasMapperLib.Mapping.RiverMap.River In rivMap.Rivers
            For Each cxs As RasMapperLib.Mapping.RiverMap.CrossSection In river.GetCrossSections()
                If changingXSIDs.Contains(cxs.ID) Then
                    Dim usxs As RasMapperLib.Mapping.RiverMap.CrossSection = cxs.UpstreamCrossSection()
                    Dim dsxs As RasMapperLib.Mapping.RiverMap.CrossSection = cxs.DownstreamCrossSection()

                    Dim cxsList As HashSet(Of Integer) = Nothing
                    If cxsByRiver.TryGetValue(river, cxsList) = False Then
                        cxsList = New HashSet(Of Integer)
                        cxsByRiver(river) = cxsList
                    End If

                    If usxs IsNot Nothing AndAlso Not changingXSIDs.Contains(usxs.ID) Then cxsList.Add(usxs.ID)
                    If dsxs IsNot Nothing AndAlso Not changingXSIDs.Contains(dsxs.ID) Then cxsList.Add(dsxs.ID)
                End If
            Next
        Next

        Dim userStartaionings As New Dictionary(Of String, UserStationingComputer)
        For Each kvp As KeyValuePair(Of RasMapperLib.Mapping.RiverMap.River, HashSet(Of Integer)) In cxsByRiver
            Dim river As RasMapperLib.Mapping.RiverMap.River = kvp.Key
            Dim cxsIDList As HashSet(Of Integer) = kvp.Value
            Dim un As Polyline = river.CombinedPolyline
            Dim leftOverBank As New List(Of Tuple(Of Double, Double))
            For Each xsid As Integer In cxsIDList
                Dim xs As RasMapperLib.Mapping.RiverMap.CrossSection = rivMap.GetCrossSection(xsid)
                leftOverBank.Add(New Tuple(Of Double, Double)(un.Length - xs.DistanceFromEndOfRiver, xs.RiverStationUser))
            Next
            userStartaionings(river.Name) = UserStationingComputer.LoadRiverStationing(Geometry, river.Name, leftOverBank, rivMap)
        Next

        Return userStartaionings
    End Function

    ''' <summary>
    ''' Assigns river and reach from the single river line the cut line crosses, and returns True
    ''' when the row's names change or are cleared. Without a river layer, or with zero or several
    ''' crossings, the names are cleared, and it returns False only if they were already empty. With
    ''' one crossing, names equal to the current ones (ignoring case) return False; otherwise they
    ''' are written, and when nullifyRS is True the station name and computed station are cleared.
    ''' </summary>
    Public Function SetRiverReachGeospatially(xsID As Integer, Optional nullifyRS As Boolean = True) As Boolean
        Dim geom As RASGeometry = Me.Geometry
        Dim rivers As RASRiver = geom.River
        Dim riName As String = GetRiverName(xsID), rcName As String = GetReachName(xsID)

        ' Do not proceed if the river layer doesn't exist.
        If rivers Is Nothing OrElse rivers.FeatureCount() = 0 Then
            If String.IsNullOrEmpty(riName) AndAlso String.IsNullOrEmpty(rcName) Then
                ClearRRRSColumns(xsID)
                Return False
            Else
                ClearRRRSColumns(xsID)
                Return True
            End If

        End If
        ' Find the River, Reach and Downstream node, and set the XS to UpBX
        Dim intersects As List(Of PolylineIntersection) = geom.XSIntersectRiver(xsID)
        If intersects.Count = 1 Then
            Dim ridx As Integer = intersects.First().APolylineIndex
            Dim rivN As String = rivers.GetRiverName(ridx)
            Dim rchN As String = rivers.GetReachName(ridx)

            If String.Equals(riName, rivN, StringComparison.CurrentCultureIgnoreCase) AndAlso
               String.Equals(rcName, rchN, StringComparison.CurrentCultureIgnoreCase) Then
                Return False
            End If

            SetRiverName(xsID, rivN)
            SetReachName(xsID, rchN)

            If nullifyRS Then
                SetRiverStationName(xsID, "")
                SetRiverStationComputed(xsID, Double.NaN)
            End If

            Return True
        Else
            ' Clear riv, rch or downstream node and maybe RS  columns if not already empty and return false
            If String.IsNullOrEmpty(riName) AndAlso String.IsNullOrEmpty(rcName) Then
                Return False
            Else
                ClearRRRSColumns(xsID)
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Shared core for cross-section and structure layers. It finds the one river line the feature
    ''' crosses and takes the upstream and downstream cross sections from the river map: by fid for
    ''' this layer, by station along the river for a structure layer. It then computes an unrounded
    ''' station, rounds it to fit strictly between those neighbours, and writes station, river and
    ''' reach into the row. With no river layer nothing changes; with zero or several crossings the
    ''' names are cleared.
    ''' </summary>
    Friend Shared Sub ComputeSetRRRSInternal(Of T As {PolylineFeatureLayer, IHasRRRSLayer, IGeometryLayer})(layer As T, fid As Integer, dontUpdateRSIfReachIdentical As Boolean,
                                                      Optional userSta As UserStationingComputer = Nothing,
                                                      Optional ByRef rivMap As Mapping.RiverMap = Nothing)
        Dim xsLine As Polyline = layer.GetPolyline(fid)
        Dim rivers As RASRiver = layer.Geometry.River

        '' Do not proceed if the river layer doesn't exist.
        If rivers Is Nothing OrElse rivers.FeatureCount() = 0 Then
            Exit Sub
        End If

        Dim riverStationData = layer.Geometry.RiverStationing

        ' Find the River, Reach and Downstream node, and set the XS to UpBX
        Dim intersects As List(Of PolylineIntersection) = layer.Geometry.UnknownIntersectRiver(layer, fid)
        If intersects.Count = 1 Then
            Dim intersect As PolylineIntersection = intersects.First()
            Dim idx As Integer = intersect.APolylineIndex
            Dim riverName As String = rivers.GetRiverName(idx)
            Dim reachName As String = rivers.GetReachName(idx)

            ' If dontUpdateRSIfReachIdentical is True, then we do not want to re-compute the value if
            ' the river and reach have not changed.
            If dontUpdateRSIfReachIdentical Then
                ' Names are compared with =, which is case-sensitive, so a change in case alone
                ' counts as a change here.
                If riverName = layer.GetRiverName(fid) AndAlso reachName = layer.GetReachName(fid) Then Exit Sub
            End If

            ' A river map created here is handed back through ByRef, so later calls in a batch
            ' reuse it.
            If rivMap Is Nothing Then rivMap = layer.Geometry.CreateRiverMap(True)
            Dim river As Mapping.RiverMap.River = rivMap.GetRiver(riverName)
            Dim unrounded As Polyline = river.CombinedPolyline
            ' A combined river line with fewer than two points cannot give a distance, so the row
            ' is left as it is.
            If unrounded Is Nothing OrElse unrounded.Count <= 1 Then
                Exit Sub
            End If
            ' The crossing point lies on one reach polyline. It is projected onto the river's
            ' combined line so that distances are measured along the whole river.
            Dim rivPop As PointOnPolyline = unrounded.NearestPointOnPolyline(intersect.APointOnPolyline.PointM)
            Dim us As Mapping.RiverMap.CrossSection = Nothing
            Dim ds As Mapping.RiverMap.CrossSection = Nothing

            Dim nxs As Mapping.RiverMap.CrossSection = Nothing
            If TypeOf (layer) Is RASXS Then
                nxs = rivMap.GetCrossSection(fid)
                us = nxs.UpstreamCrossSection()
                ds = nxs.DownstreamCrossSection()
            ElseIf TypeOf (layer) Is StructureLayer Then
                Dim station As Double = unrounded.DistanceAlong(rivPop)
                rivMap.GetReach(river, reachName).UpstreamAndDownstreamCrossSection(station, us, ds)
            End If

            ' Without user stationing from the caller, anchors are taken from the immediate
            ' neighbours only, as (distance from the start of the combined line, user station)
            ' pairs.
            If userSta Is Nothing Then
                Dim leftOverBank As New List(Of Tuple(Of Double, Double))

                If us IsNot Nothing Then
                    leftOverBank.Add(New Tuple(Of Double, Double)(unrounded.Length - us.DistanceFromEndOfRiver, us.RiverStationUser))
                End If
                If ds IsNot Nothing Then
                    leftOverBank.Add(New Tuple(Of Double, Double)(unrounded.Length - ds.DistanceFromEndOfRiver, ds.RiverStationUser))
                End If

                userSta = UserStationingComputer.LoadRiverStationing(layer.Geometry, riverName, leftOverBank, rivMap)
            End If

            Dim computedStation As Double = ComputeRSUnrounded(unrounded, rivPop, userSta, Nothing)

            ' Defaults of MaxValue and MinValue leave the rounding unbounded on a side that has no
            ' neighbour.
            Dim rs1 As Double = Double.MaxValue
            Dim rs2 As Double = Double.MinValue

            If us IsNot Nothing Then rs1 = us.RiverStationUser
            If ds IsNot Nothing Then rs2 = ds.RiverStationUser

            computedStation = ComputeAppropriateRiverStationRounding(computedStation, rs1, rs2)

            ' Writing the result into the river map lets later rows in the same pass use it as
            ' their neighbour's station.
            If nxs IsNot Nothing Then
                nxs.RiverStationUser = computedStation
            End If

            layer.SetRiverStationComputed(fid, computedStation)
            ' The station name is the default string form of the rounded Double.
            layer.SetRiverStationName(fid, computedStation.ToString())
            layer.SetRiverName(fid, rivers.GetRiverName(idx))
            layer.SetReachName(fid, rivers.GetReachName(idx))
        Else
            If intersects.Count > 1 Then
                ' Multiple river lines are intersected by a single XS
                layer.ClearRRRSColumns(fid)
            Else
                ' Clear XS Riv Reach
                layer.ClearRRRSColumns(fid)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Tries rounding to the configured number of decimal places, then up to five more, and keeps
    ''' the first result that is strictly below the upstream station and strictly above the
    ''' downstream one; if none fits, the unrounded value is returned. Example: with two places,
    ''' station 1000.004 and neighbours 1000.01 and 1000.00, rounding gives 1000.00, which is not
    ''' above the downstream value, so three places give 1000.004. Math.Round uses banker's rounding
    ''' at midpoints.
    ''' </summary>
    Public Shared Function ComputeAppropriateRiverStationRounding(riverStation As Double, usXSRS As Double, dsXSRS As Double) As Double
        For i As Integer = SharedData.RiverStationDecimalPlaces To SharedData.RiverStationDecimalPlaces + 5
            Dim s As Double = Math.Round(riverStation, i)
            If s < usXSRS AndAlso s > dsXSRS Then
                riverStation = s
                Exit For
            End If
        Next
        Return riverStation
    End Function

    Private Sub ComputeSetRRRSInternal(fID As Integer, dontUpdateRSIfReachIdentical As Boolean,
                                               Optional userSta As UserStationingComputer = Nothing,
                                               Optional ByRef rivMap As Mapping.RiverMap = Nothing)
        ComputeSetRRRSInternal(Me, fID, dontUpdateRSIfReachIdentical, userSta, rivMap)
    End Sub

    Public Shared Function ComputeRSUnrounded(completeRiverLine As Polyline, rivPop As PointOnPolyline, userSta As UserStationingComputer, Optional cumulativeSegLengths() As Double = Nothing) As Double
        ' Calculates an unrounded value for the river station, using the user's river stationing when available
        ' and otherwise the distance from the end of the river line.

        Dim computedRiverStation As Double

        ' User stationing is interpolated at the distance from the start of the combined line. A
        ' NaN result, like missing user stationing, falls back to the distance from the end of the
        ' line.
        If userSta Is Nothing Then
            computedRiverStation = ComputeRSUnroundedDefault(completeRiverLine, rivPop, cumulativeSegLengths)
        Else
            Dim userComputed As Double = userSta.InterpolateUserStation(completeRiverLine.DistanceAlong(rivPop))
            If Double.IsNaN(userComputed) Then
                computedRiverStation = ComputeRSUnroundedDefault(completeRiverLine, rivPop, cumulativeSegLengths)
            Else
                computedRiverStation = userComputed
            End If

        End If
        Return computedRiverStation
    End Function

    ''' <summary>
    ''' Default station: the line's length minus the distance along it to the point, that is, the
    ''' distance from the end of the line, times the unit conversion factor. Example: length 5000
    ''' and distance 1200 give 3800 before conversion. Precomputed cumulative segment lengths, when
    ''' given, switch to the faster distance call.
    ''' </summary>
    Private Shared Function ComputeRSUnroundedDefault(completeRiverLine As Polyline, rivPop As PointOnPolyline, Optional cumulativeSegLengths() As Double = Nothing) As Double
        Dim computedRiverStation As Double = 0
        If cumulativeSegLengths.IsNullOrEmpty() Then
            computedRiverStation = (completeRiverLine.Length - completeRiverLine.DistanceAlong(rivPop))
        Else
            computedRiverStation = (completeRiverLine.Length - completeRiverLine.DistanceAlongFast(rivPop, cumulativeSegLengths))
        End If
        computedRiverStation *= SharedData.RSConversionFactor()
        Return computedRiverStation
    End Function

#End Region

#Region " HDF Methods "

    ''' <summary>
    ''' Rounds the user stations of all cross sections on one river, pair by pair in list order,
    ''' then writes them as station names. Each pair is first rounded to the configured places;
    ''' while the second value is not below the first, both are re-rounded with one more place, up
    ''' to five more. Example: with two places, 1000.004 then 1000.001 both round to 1000.00, so
    ''' three places give 1000.004 and 1000.001.
    ''' </summary>
    Private Sub RecomputeRiverStationsOnRiver(rivName As String, Optional ByRef rivMap As Mapping.RiverMap = Nothing)
        If FeatureTable().Rows.Count < 1 Then Exit Sub
        If rivMap Is Nothing Then rivMap = Geometry.CreateRiverMap(True)
        Dim xsList As List(Of Mapping.RiverMap.CrossSection) = rivMap.GetCrossSectionsOnRiver(rivName)

        For n As Integer = 0 To xsList.Count - 1
            Dim xs As Mapping.RiverMap.CrossSection = xsList(n)
            If n = 0 Then Continue For
            Dim us As Mapping.RiverMap.CrossSection = xsList(n - 1)
            us.RiverStationUser = Math.Round(us.RiverStationComputed_WithRMM, SharedData.RiverStationDecimalPlaces)
            xs.RiverStationUser = Math.Round(xs.RiverStationComputed_WithRMM, SharedData.RiverStationDecimalPlaces)
            For i As Integer = SharedData.RiverStationDecimalPlaces + 1 To SharedData.RiverStationDecimalPlaces + 5
                If xs.RiverStationUser < us.RiverStationUser Then Exit For
                Dim x1 As Double = Math.Round(xs.RiverStationComputed_WithRMM, i)
                Dim u1 As Double = Math.Round(us.RiverStationComputed_WithRMM, i)
                xs.RiverStationUser = x1
                us.RiverStationUser = u1
            Next
        Next

        For Each xs As Mapping.RiverMap.CrossSection In xsList
            Dim s As String = xs.RiverStationUser.ToString()
            SetRiverStationName(xs.ID, s)
        Next
    End Sub

    ''' <summary>
    ''' Reads an info array and a value array for blocked ineffective areas from the layer's source
    ''' file when the base path exists as a dataset; otherwise both outputs are set to Nothing. The
    ''' two read paths append " Info" and " Values" to that base path.
    ''' </summary>
    Private Sub ReadIneffectiveBlocks(ByRef info As Integer(,), ByRef values As Single(,))
        Using hr As New H5Reader(SourceFilename)
            Dim infoPath As String = RASGeometry.HDFGroupCrossSections + "/Blocked Ineffective"
            If hr.ExistsAsDataset(infoPath) Then
                hr.ReadDataset(infoPath + " Info", info)
                hr.ReadDataset(infoPath + " Values", values)
            Else
                info = Nothing
                values = Nothing
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Same pattern as ReadIneffectiveBlocks, applied to the blocked-obstruction info and value
    ''' arrays.
    ''' </summary>
    Private Sub ReadObstructionBlocks(ByRef info As Integer(,), ByRef values As Single(,))
        Using hr As New H5Reader(SourceFilename)
            Dim infoPath As String = RASGeometry.HDFGroupCrossSections + "/Blocked Obstructions"
            If hr.ExistsAsDataset(infoPath) Then
                hr.ReadDataset(infoPath + " Info", info)
                hr.ReadDataset(infoPath + " Values", values)
            Else
                info = Nothing
                values = Nothing
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Bundles the six hydraulic-table columns of one row into a HydraulicTableParameters object.
    ''' </summary>
    Public Function GetHydraulicTableParameters(xsid As Integer) As HydraulicTableParameters
        Return New HydraulicTableParameters With {
            .LOBSlices = GetHPLOBSlices(xsid),
            .ChannelSlices = GetHPChanSlices(xsid),
            .ROBSlices = GetHPROBSlices(xsid),
            .VerticalSlices = GetHPVertSliceCount(xsid),
            .StartingElevation = GetHPStartElev(xsid),
            .ElevationIncrement = GetHPVertIncr(xsid)
        }
    End Function

    ''' <summary>
    ''' Reads the base-output water-surface and flow time series for one cross section, labelled
    ''' with fixed unit strings, using the fid directly as the index into the base output. Returns
    ''' Nothing when no results are attached.
    ''' </summary>
    Public Function ReadXS(fid As Integer) As List(Of TimeSeriesVariable)
        Dim results As RASResults = Geometry.Results
        If results Is Nothing Then Return Nothing
        Dim tsVars As New List(Of TimeSeriesVariable)

        'Read Stage Data
        Dim stage() As Single = Nothing
        results.ReadUnsteadyTimeSeries("Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface", fid, stage, True)
        tsVars.Add(New TimeSeriesVariable("Stage", "ft", stage))

        'Read Flow Data
        Dim flow() As Single = Nothing
        results.ReadUnsteadyTimeSeries("Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Flow", fid, flow, True)
        tsVars.Add(New TimeSeriesVariable("Flow", "cfs", flow))

        Return tsVars
    End Function

    ''' <summary>
    ''' Reads the same series from the DSS hydrograph output block. That block lists only some cross
    ''' sections, so the fid is first translated to the block's index, and Nothing is returned when
    ''' the section is not in it. Units and the dataset's stored maximum and minimum come from HDF
    ''' attributes, and the extremes are returned as constant series the length of the stage series.
    ''' </summary>
    Public Function ReadXS_DSSHydrograph(fid As Integer) As List(Of TimeSeriesVariable)
        If Geometry.Results Is Nothing Then Return Nothing
        EnsureBaseFIDToLocalFIDDictionary()
        Dim dssFID As Integer
        If _outputTypeToBaseFIDToLocalFID("Results/Unsteady/Output/Output Blocks/DSS Hydrograph Output").ContainsKey(fid) Then
            dssFID = _outputTypeToBaseFIDToLocalFID("Results/Unsteady/Output/Output Blocks/DSS Hydrograph Output")(fid)
        Else
            Return Nothing
        End If
        Dim results As RASResults = Geometry.Results
        If results Is Nothing Then Return Nothing
        Dim tsVars As New List(Of TimeSeriesVariable)

        'Read Stage Data
        Dim stage() As Single = Nothing
        Dim path As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface".Replace("Base Output", "DSS Hydrograph Output")
        results.ReadUnsteadyTimeSeries(path, dssFID, stage, True)
        Dim unitsS As String = ""
        Dim maxS As Single
        Dim minS As Single
        Using hr As New H5Reader(results.SourceFilename)
            unitsS = hr.TryReadStringAttributeScalar(path, "Variable Units", "")
            hr.ReadAttributeScalar(path, "Maximum Value of Data Set", maxS)
            hr.ReadAttributeScalar(path, "Minimum Value of Data Set", minS)
        End Using
        tsVars.Add(New TimeSeriesVariable("Stage", unitsS, stage))

        Dim stageMax(stage.Length - 1) As Single
        Buffers.ArraySetAllVB(stageMax, maxS)
        tsVars.Add(New TimeSeriesVariable("Stage-Max", unitsS, stageMax))

        Dim stageMin(stage.Length - 1) As Single
        Buffers.ArraySetAllVB(stageMin, minS)
        tsVars.Add(New TimeSeriesVariable("Stage-Min", unitsS, stageMin))

        'Read Flow Data
        Dim flow() As Single = Nothing
        path = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Flow".Replace("Base Output", "DSS Hydrograph Output")
        results.ReadUnsteadyTimeSeries(path, dssFID, flow, True)
        Dim unitsF As String = ""
        Dim maxF As Single
        Dim minF As Single
        Using hr As New H5Reader(results.SourceFilename)
            unitsF = hr.TryReadStringAttributeScalar(path, "Variable Units", "")
            hr.ReadAttributeScalar(path, "Maximum Value of Data Set", maxF)
            hr.ReadAttributeScalar(path, "Minimum Value of Data Set", minF)
        End Using
        tsVars.Add(New TimeSeriesVariable("Flow", unitsF, flow))

        Dim flowMax(stage.Length - 1) As Single
        Buffers.ArraySetAllVB(flowMax, maxF)
        tsVars.Add(New TimeSeriesVariable("Flow-Max", unitsF, flowMax))

        Dim flowMin(stage.Length - 1) As Single
        Buffers.ArraySetAllVB(flowMin, minF)
        tsVars.Add(New TimeSeriesVariable("Flow-Min", unitsF, flowMin))

        Return tsVars
    End Function

    ''' <summary>
    ''' Fids of this layer that appear in the DSS hydrograph output, or Nothing when there are no
    ''' results.
    ''' </summary>
    Public Function GetDSSHydrographXSFIDs() As List(Of Integer)
        If Geometry.Results Is Nothing Then Return Nothing
        EnsureBaseFIDToLocalFIDDictionary()
        Return _outputTypeToBaseFIDToLocalFID("Results/Unsteady/Output/Output Blocks/DSS Hydrograph Output").Keys.ToList()
    End Function

    ''' <summary>
    ''' Returns the cross-section names of one output block, in that block's order. When a compound
    ''' attributes dataset exists, its string columns up to and including Station are joined with "
    ''' - " after trimming trailing spaces. Example: Main, Upper and 1000 give "Main - Upper -
    ''' 1000", the same form as GetFeatureName. Otherwise names are rebuilt from node pointers and
    ''' the geometry node lists.
    ''' </summary>
    Private Function GetOutputTypeXSNames(outputType As String) As String()
        If outputType <> "Results/Unsteady/Output/Output Blocks/Base Output" AndAlso
           outputType <> "Results/Unsteady/Output/Output Blocks/DSS Hydrograph Output" AndAlso
           outputType <> "Results/Unsteady/Output/Output Blocks/DSS Profile Output" Then
            Throw New ArgumentException("outputType does not match any known output types.  The known output types are: Results/Unsteady/Output/Output Blocks/Base Output, Results/Unsteady/Output/Output Blocks/DSS Hydrograph Output, Results/Unsteady/Output/Output Blocks/DSS Profile Output")
        End If

        Dim outputTypeXSNames As String() = Nothing

        Using h5 As New H5Reader(Geometry.Results.SourceFilename)

            Dim attemptedCompoundRead As Boolean = False
            Dim cp As String = outputType & "/Unsteady Time Series/Cross Sections/Cross Section Attributes"
            If h5.ExistsAsDataset(cp) Then
                Try
                    ' Once a compound read is attempted, the fallback below is skipped; an error
                    ' inside the read is swallowed, leaving the names as far as they were filled,
                    ' or Nothing.
                    If h5.GetDatasetType(cp) Is GetType(CompoundFieldDefinition) Then
                        attemptedCompoundRead = True

                        Dim compoundData As Dictionary(Of CompoundFieldDefinition, Array) = h5.ReadCompoundElements(cp)

                        ' Only a dataset with more than one field is treated as name columns, and
                        ' the array size comes from the length of the first field.
                        If compoundData.Count > 1 Then
                            ' Vector data has multiple columns
                            Dim compoundVector As KeyValuePair(Of CompoundFieldDefinition, Array) = compoundData.First()
                            outputTypeXSNames = New String(compoundVector.Value.Length - 1) {}

                            For Each columnName As KeyValuePair(Of CompoundFieldDefinition, Array) In compoundData

                                Dim columnData() As String = TryCast(columnName.Value, String())

                                For i As Integer = 0 To columnName.Value.Length - 1
                                    If outputTypeXSNames(i) Is Nothing Then outputTypeXSNames(i) = ""

                                    If Not String.IsNullOrWhiteSpace(columnData(i)) Then
                                        outputTypeXSNames(i) &= columnData(i).TrimEnd() & " - "
                                    End If
                                Next

                                If columnName.Key.Name = "Station" Then Exit For

                            Next columnName

                            For i As Integer = 0 To outputTypeXSNames.Length - 1
                                If Not String.IsNullOrEmpty(outputTypeXSNames(i)) Then
                                    outputTypeXSNames(i) = outputTypeXSNames(i).Substring(0, outputTypeXSNames(i).Length - " - ".Length)
                                End If
                            Next
                        End If
                    End If
                Catch
                End Try
            End If

            ' Fallback: the node pointers give, for each output entry, an index into the node-info
            ' list, and node-info entries are matched to the cross-section-only names in order.
            If Not attemptedCompoundRead Then
                Dim cp2 As String = outputType & "/Unsteady Time Series/Cross Sections/"
                If h5.ExistsAsGroup(cp2) Then
                    Dim notSlashedDS As Integer() = CType(h5.ReadAllAttributes(cp2)("Node Pointers"), Integer())
                    Dim nodeInfoPath As String = "Results/Unsteady/Geometry Info/Node Info"
                    Dim nodeInfo As String() = Nothing
                    h5.ReadDataset(nodeInfoPath, nodeInfo)
                    Dim nodeDS As String = "Results/Unsteady/Geometry Info/Cross Section Only"
                    Dim nodes As String() = Nothing
                    h5.ReadDataset(nodeDS, nodes)

                    Dim nodeInfoIndex As Integer = 0
                    Dim geometryDataSetIndexes As New Dictionary(Of Integer, Integer)

                    ' nodeInfoIndex is not reset between nodes, so both lists are walked forward
                    ' together and must be in the same order. An entry matches when it contains
                    ' the node name, ends with " XS", and the character after the name is not a
                    ' digit, so a name such as 100 does not match inside 1000.
                    For nodesIndex As Integer = 0 To nodes.Length - 1

                        While nodeInfoIndex < nodeInfo.Length
                            Dim nodeInfoName As String = nodeInfo(nodeInfoIndex).TrimEnd()
                            Dim nodeName As String = nodes(nodesIndex).ReduceWhitespace().TrimEnd()
                            If nodeInfoName.Contains(nodeName) AndAlso nodeInfoName.EndsWith(" XS") Then
                                Dim terminationIndex As Integer = nodeInfoName.IndexOf(nodeName) + nodeName.Length
                                If Not IsNumeric(nodeInfoName(terminationIndex)) Then
                                    geometryDataSetIndexes(nodeInfoIndex) = nodesIndex
                                    Exit While
                                End If
                            End If
                            nodeInfoIndex += 1
                        End While
                    Next

                    Dim xsNames As New List(Of String)
                    ' Each pointer is looked up among the matched node-info indexes, and the
                    ' matching cross-section-only position is used as a fid of this layer to form
                    ' the name.
                    For i As Integer = 0 To notSlashedDS.Length - 1
                        If geometryDataSetIndexes.ContainsKey(notSlashedDS(i)) Then
                            xsNames.Add(GetFeatureName(geometryDataSetIndexes(notSlashedDS(i))))
                        End If
                    Next

                    outputTypeXSNames = xsNames.ToArray()
                End If
            End If
        End Using

        Return outputTypeXSNames
    End Function


    ''' <summary>
    ''' Looks up a profile by name and reads the water surface of one cross section. An unknown name
    ''' returns NaN, unless replaceUnknownTimestepWithMaxProfile is set and the results are
    ''' unsteady; then Integer.MaxValue is passed as the profile index. Precomputed encroachment
    ''' stations, when the results have them, are returned through encrLeft and encrRight.
    ''' </summary>
    Public Function TryGetWSEL(xsID As Integer, profileName As String, Optional replaceUnknownTimestepWithMaxProfile As Boolean = True, Optional ByRef encrLeft As Single = Single.NaN, Optional ByRef encrRight As Single = Single.NaN) As Single
        Dim geom As RASGeometry = Geometry
        If geom Is Nothing Then Return Single.NaN

        Dim results As RASResults = geom.Results
        If results Is Nothing Then Return Single.NaN

        Dim profileIndex As Integer = results.ProfileIndex(profileName)

        If profileIndex = -1 Then
            If replaceUnknownTimestepWithMaxProfile AndAlso results.UnsteadyHydraulics Then
                profileIndex = Integer.MaxValue
            Else
                Return Single.NaN
            End If
        End If

        Dim preComputedLeftAndRightEncrStations() As Tuple(Of Single, Single) = results.ReadXSEncroachments(profileIndex)
        If Not preComputedLeftAndRightEncrStations.IsNullOrEmpty() Then
            encrLeft = preComputedLeftAndRightEncrStations(xsID).Item1
            encrRight = preComputedLeftAndRightEncrStations(xsID).Item2
        End If

        Return results.ReadXS_WSEL(xsID, profileIndex)

    End Function

    ''' <summary>
    ''' Builds polygons, in station-elevation space, for each wetted stretch of the profile below
    ''' the water surface. A stretch opens where the ground drops through the water surface and
    ''' closes where it rises through it, or at the profile's last point. Each closed stretch
    ''' becomes a polygon of its top edge and the ground points under it, clipped on the left and
    ''' right by levee and encroachment limits when present. No water surface gives an empty list.
    ''' </summary>
    Public Function GetFilledWSPolygon(xsID As Integer, profileName As String, Optional replaceUnknownTimestepWithMaxProfile As Boolean = True, Optional ByRef encrLeft As Single = Single.NaN, Optional ByRef encrRight As Single = Single.NaN) As List(Of Polygon)

        Dim profileElevation As Single = TryGetWSEL(xsID, profileName, replaceUnknownTimestepWithMaxProfile, encrLeft, encrRight)

        Dim hasLeftLevee As Boolean, leftLeveeElevation As Single
        Dim hasRightLevee As Boolean, rightLeveeElevation As Single

        Dim polygonList As New List(Of Polygon) From {}

        Dim vertices As Profile
        Dim profileLeft As Single
        Dim profileRight As Single

        If Not Single.IsNaN(profileElevation) Then

            ' When a levee's stored elevation is at or above the water surface, its station
            ' becomes the limit on that side; the limit is held in the variable named
            ' leftLeveeElevation or rightLeveeElevation.
            If GetLeftLeveeElev(xsID) >= profileElevation Then

                hasLeftLevee = True
                leftLeveeElevation = GetLeftLevee(xsID)

            End If

            If GetRightLeveeElev(xsID) >= profileElevation Then

                hasRightLevee = True
                rightLeveeElevation = GetRightLevee(xsID)
            End If

            ' An encroachment station also sets a limit; on either side, the larger of the levee
            ' station and the encroachment station is kept.
            If Not Single.IsNaN(encrLeft) Then
                hasLeftLevee = True
                If encrLeft > leftLeveeElevation Then
                    leftLeveeElevation = encrLeft
                End If
            End If

            If Not Single.IsNaN(encrRight) Then
                hasRightLevee = True
                If encrRight > rightLeveeElevation Then
                    rightLeveeElevation = encrRight
                End If
            End If

            ' Find left and right boundaries to the profile
            vertices = GetProfile(xsID)

            ' A first point already at or below the water surface opens a stretch at the profile's
            ' first station.
            If profileElevation >= vertices(0).Y Then
                profileLeft = vertices(0).X
            End If

            For v As Integer = 1 To vertices.Count - 1

                Dim hasLeft As Boolean = False
                Dim hasRight As Boolean = False

                Dim p1 As New PointMs

                ' Ground falling through the water surface opens a stretch at the linearly
                ' interpolated crossing station. Example: points (10, 105) and (20, 95) with water
                ' at 100 give station 15.
                If vertices(v - 1).Y > profileElevation And vertices(v).Y <= profileElevation Then
                    'On the Left

                    profileLeft = vertices(v - 1).X + (vertices(v).X - vertices(v - 1).X) / (vertices(v).Y - vertices(v - 1).Y) * (profileElevation - vertices(v - 1).Y)

                ElseIf vertices(v - 1).Y < profileElevation And vertices(v).Y >= profileElevation Then 'On the Right
                    profileRight = vertices(v - 1).X + (vertices(v).X - vertices(v - 1).X) / (vertices(v).Y - vertices(v - 1).Y) * (profileElevation - vertices(v - 1).Y)
                    hasRight = True
                End If

                ' A last point still below the water surface closes the stretch at the last
                ' station.
                If v = vertices.Count - 1 And profileElevation > vertices(vertices.Count - 1).Y Then
                    profileRight = vertices(vertices.Count - 1).X
                    hasRight = True
                End If

                If hasRight = True Then
                    hasRight = False
                    hasLeft = True

                    ' A stretch lying entirely left of the left limit is dropped; otherwise its
                    ' left edge is moved to the limit, and the ground point there is added first.
                    If hasLeftLevee Then
                        If profileRight < leftLeveeElevation Then
                            hasLeft = False
                        End If

                        If profileLeft < leftLeveeElevation Then
                            profileLeft = leftLeveeElevation
                            Dim elev As Single = vertices.Query(profileLeft)
                            p1.Add(New PointM(profileLeft, elev))
                        End If
                    End If

                    If hasLeft = True Then
                        p1.Add(New PointM(profileLeft, profileElevation))
                    End If

                    ' A stretch starting right of the right limit is dropped. A stretch reaching
                    ' past the limit is cut there, adding the water-surface point and then the
                    ' ground point at the limit.
                    If hasRightLevee Then
                        If profileLeft > rightLeveeElevation Then
                            hasLeft = False
                        End If
                        If profileRight > rightLeveeElevation Then
                            profileRight = rightLeveeElevation
                            p1.Add(New PointM(profileRight, profileElevation))
                            Dim elev As Single = vertices.Query(profileRight)
                            p1.Add(New PointM(profileRight, elev))
                        Else
                            p1.Add(New PointM(profileRight, profileElevation))
                        End If
                    ElseIf hasLeft = True Then
                        p1.Add(New PointM(profileRight, profileElevation))
                    End If

                    If hasLeft = True Then
                        ' Ground points are added from right to left. Points beyond the right
                        ' edge, or on it above water, are skipped, and the walk stops at a point
                        ' left of the left edge or on it above water.
                        For i As Integer = vertices.Count - 1 To 0 Step -1
                            If vertices(i).X = profileRight And vertices(i).Y > profileElevation Then
                            ElseIf vertices(i).X > profileRight Then
                            ElseIf vertices(i).X = profileLeft And vertices(i).Y > profileElevation Then
                                Exit For
                            ElseIf vertices(i).X < profileLeft Then
                                Exit For
                            Else
                                p1.Add(New PointM(vertices(i).X, vertices(i).Y))
                            End If
                        Next

                        polygonList.Add(New Polygon(p1))
                    End If
                End If
            Next
        End If
        Return polygonList
    End Function

    ''' <summary>
    ''' Builds the fid translation tables once. Both output blocks always get an entry, possibly
    ''' empty, so lookups by block path never fail. The names of each block are mapped to their
    ''' positions and matched against GetFeatureName for every row. Rows are filled only when both
    ''' blocks' name lists were found, and a duplicated name maps to its last position.
    ''' </summary>
    Private Sub EnsureBaseFIDToLocalFIDDictionary()
        If _outputTypeToBaseFIDToLocalFID Is Nothing Then
            _outputTypeToBaseFIDToLocalFID = New Dictionary(Of String, Dictionary(Of Integer, Integer))
            _outputTypeToBaseFIDToLocalFID.Add("Results/Unsteady/Output/Output Blocks/DSS Hydrograph Output", New Dictionary(Of Integer, Integer))
            _outputTypeToBaseFIDToLocalFID.Add("Results/Unsteady/Output/Output Blocks/DSS Profile Output", New Dictionary(Of Integer, Integer))

            Dim dssXS As String() = GetOutputTypeXSNames("Results/Unsteady/Output/Output Blocks/DSS Hydrograph Output")
            If dssXS IsNot Nothing Then
                Dim dssXSNameToLocalFID As New Dictionary(Of String, Integer)
                For i As Integer = 0 To dssXS.Length - 1
                    dssXSNameToLocalFID(dssXS(i)) = i
                Next
                Dim dssOutputXSNames As String() = GetOutputTypeXSNames("Results/Unsteady/Output/Output Blocks/DSS Profile Output")
                If dssOutputXSNames IsNot Nothing Then
                    Dim dssOutputXSNameToLocalFID As New Dictionary(Of String, Integer)
                    For i As Integer = 0 To dssOutputXSNames.Length - 1
                        dssOutputXSNameToLocalFID(dssOutputXSNames(i)) = i
                    Next

                    For i As Integer = 0 To FeatureCount() - 1
                        Dim featureName As String = GetFeatureName(i)
                        If dssXSNameToLocalFID.ContainsKey(featureName) Then
                            _outputTypeToBaseFIDToLocalFID("Results/Unsteady/Output/Output Blocks/DSS Hydrograph Output")(i) = dssXSNameToLocalFID(featureName)
                        End If
                        If dssOutputXSNameToLocalFID.ContainsKey(featureName) Then
                            _outputTypeToBaseFIDToLocalFID("Results/Unsteady/Output/Output Blocks/DSS Profile Output")(i) = dssOutputXSNameToLocalFID(featureName)
                        End If
                    Next
                End If
            End If
        End If

    End Sub

#End Region

#Region " Data Properties "

    ''' <summary>
    ''' Node name and description default to an empty string when the cell is empty.
    ''' </summary>
    Public Function GetNodeName(fid As Integer) As String
        Return FeatureTable().GetString(fid, "Node Name", "")
    End Function

    Public Sub SetNodeName(fid As Integer, nodeName As String)
        FeatureRow(fid).Item("Node Name") = nodeName
    End Sub

    Public Function GetNodeDescription(fid As Integer) As String
        Return FeatureTable().GetString(fid, "Node Descriptions", "")
    End Function

    Public Sub SetNodeDescription(fid As Integer, desc As String)
        FeatureRow(fid).Item("Node Descriptions") = desc
    End Sub

    ''' <summary>
    ''' Value type, so copies are independent, which is why edits to list elements must be written
    ''' back. Equality compares stations and elevation within 0.01 and ignores Permanent; the hash
    ''' uses values rounded to two decimals.
    ''' </summary>
    Public Structure IneffectiveBlock
        Public LeftStation As Single
        Public RightStation As Single
        Public Elevation As Single
        Public Permanent As Boolean
        Public Sub New(ls As Single, rs As Single, elev As Single, perm As Boolean)
            LeftStation = ls
            RightStation = rs
            Elevation = elev
            Permanent = perm
        End Sub

        Public Overrides Function Equals(obj As Object) As Boolean
            If TypeOf obj Is IneffectiveBlock Then
                Dim ib As IneffectiveBlock = CType(obj, IneffectiveBlock)
                Return (Math.Abs(LeftStation - ib.LeftStation) < 0.01 AndAlso Math.Abs(RightStation - ib.RightStation) < 0.01 AndAlso Math.Abs(Elevation - ib.Elevation) < 0.01)
            Else
                Return False
            End If
        End Function

        Public Overrides Function GetHashCode() As Integer
            Dim a As Single = CSng(Math.Round(LeftStation, 2))
            Dim b As Single = CSng(Math.Round(RightStation, 2))
            Dim c As Single = CSng(Math.Round(Elevation, 2))
            Return MathHelpers.CombineHashCodes(a, b, c)
        End Function
    End Structure
    ''' <summary>
    ''' Returns the list object stored in the row itself, or Nothing when the cell is empty; callers
    ''' that change its elements change the row's data.
    ''' </summary>
    Public Function GetIneffectives(fid As Integer) As List(Of IneffectiveBlock)
        Dim ineffectives As Object = FeatureRow(fid).Item(sIneffectiveRegions)
        If IsDBNull(ineffectives) OrElse ineffectives Is Nothing Then
            Return Nothing
        Else
            Return TryCast(ineffectives, List(Of IneffectiveBlock))
        End If
    End Function

    ''' <summary>
    ''' Stores the given list object as it is, so later changes to that list show up in the row.
    ''' </summary>
    Public Sub SetIneffectives(fid As Integer, ineffectives As List(Of IneffectiveBlock))
        FeatureRow(fid).Item(sIneffectiveRegions) = ineffectives
    End Sub

    ''' <summary>
    ''' Same value-type and tolerance rules as IneffectiveBlock, without a permanent flag.
    ''' </summary>
    Public Structure Obstruction
        Public LeftStation As Single
        Public RightStation As Single
        Public Elevation As Single
        Public Sub New(ls As Single, rs As Single, elev As Single)
            LeftStation = ls
            RightStation = rs
            Elevation = elev
        End Sub
        Public Overrides Function Equals(obj As Object) As Boolean
            If TypeOf obj Is Obstruction Then
                Dim ib As Obstruction = CType(obj, Obstruction)
                Return (Math.Abs(LeftStation - ib.LeftStation) < 0.01 AndAlso Math.Abs(RightStation - ib.RightStation) < 0.01 AndAlso Math.Abs(Elevation - ib.Elevation) < 0.01)
            Else
                Return False
            End If
        End Function
        Public Overrides Function GetHashCode() As Integer
            Dim a As Single = CSng(Math.Round(LeftStation, 2))
            Dim b As Single = CSng(Math.Round(RightStation, 2))
            Dim c As Single = CSng(Math.Round(Elevation, 2))
            Return MathHelpers.CombineHashCodes(a, b, c)
        End Function
    End Structure

    Public Function GetObstructions(fid As Integer) As List(Of Obstruction)
        Dim obstructions As Object = FeatureRow(fid).Item(sBlockedObstructions)
        If IsDBNull(obstructions) OrElse obstructions Is Nothing Then
            Return Nothing
        Else
            Return TryCast(obstructions, List(Of Obstruction))
        End If
    End Function

    Public Sub SetObstructions(fid As Integer, obstructions As List(Of Obstruction))
        FeatureRow(fid).Item(sBlockedObstructions) = obstructions
    End Sub

    ''' <summary>
    ''' Names have the form "River - Reach - RS"; EnsureBaseFIDToLocalFIDDictionary matches this
    ''' exact form against output-block names.
    ''' </summary>
    Public Overrides Function GetFeatureName(fid As Integer) As String
        Return FormNameUsingRRRS(GetRiverName(fid), GetReachName(fid), GetRiverStationName(fid))
    End Function

    Public Shared Function FormNameUsingRRRS(river As String, reach As String, riverStation As String) As String
        Return river + " - " + reach + " - " + riverStation
    End Function

    Public Overrides Function GetFeatureDisplayLabel(fid As Integer) As String
        Return GetRiverStationName(fid)
    End Function

    Private Sub SetAutoUpdate(xsid As Integer, value As Boolean)
        FeatureRow(xsid).Item("Auto Update") = value
    End Sub

    Public Function GetAutoUpdate(xsid As Integer) As Boolean
        Return FeatureTable.GetBoolean(xsid, "Auto Update")
    End Function


    Private Function GetTrackTerrain(xsid As Integer) As Boolean
        Return FeatureTable.GetBoolean(xsid, "Track Terrain")
    End Function
    Private Sub SetTrackTerrain(xsid As Integer, value As Boolean)
        FeatureRow(xsid).Item("Track Terrain") = value
    End Sub

    ''' <summary>
    ''' Returns NaN when the cell is empty, which the stationing shifts treat as no offset.
    ''' </summary>
    Public Function GetStationingOffset(xsid As Integer) As Single
        Return CType(FeatureTable.GetSingle(xsid, sStationOffset, Single.NaN), Single)
    End Function

    Private Sub SetStationingOffset(xsid As Integer, value As Single)
        FeatureRow(xsid).Item(sStationOffset) = value
    End Sub

    Public Sub SetAllProfilesTrackTerrain()
        For n As Integer = 0 To FeatureCount() - 1
            SetProfileTrackTerrain(n)
        Next
    End Sub

    Public Sub SetProfileTrackTerrain(xsids As IList(Of Integer))
        For Each xsid As Integer In xsids
            SetProfileTrackTerrain(xsid)
        Next
    End Sub

    ''' <summary>
    ''' Replaces the row's profile with a terrain query along the cut line, limited to the
    ''' configured maximum point count and rounded to the configured decimal places. It marks the
    ''' row as tracking terrain and sets the offset to 0, so later stationing shifts leave this
    ''' profile alone.
    ''' </summary>
    Public Sub SetProfileTrackTerrain(xsid As Integer)
        Dim pi As New TerrainQueryProfileInfo(GetPolyline(xsid), Geometry)
        pi.AttachFilterer(SharedData.MaxNumberOfPointsOnXS)
        pi.AttachDecimalPlaces(SharedData.HorizontalDecimalPlaces, SharedData.VerticalDecimalPlaces)
        SetProfileProperties(xsid, pi)
        SetTrackTerrain(xsid, True)

        SetStationingOffset(xsid, 0.0F)
    End Sub

    Public Sub SetAllProfilesPreserveChannel()
        For n As Integer = 0 To FeatureCount() - 1
            SetProfilePreserveChannel(n)
        Next
    End Sub

    Public Sub SetProfilePreserveChannel(xsids As IList(Of Integer))
        For Each xsid As Integer In xsids
            SetProfilePreserveChannel(xsid)
        Next
    End Sub

    ''' <summary>
    ''' Replaces the profile with a LinePreserverProfileInfo over this row, limited to
    ''' XSSubSet.ChannelOnly, and resets the offset to 0.
    ''' </summary>
    Public Sub SetProfilePreserveChannel(xsid As Integer)

        Dim pi As New LinePreserverProfileInfo(Me, xsid, XSSubSet.ChannelOnly)
        SetProfileProperties(xsid, pi)

        SetStationingOffset(xsid, 0.0F)
    End Sub

    Public Sub SetAllProfilesPreserveOverBanks()
        For n As Integer = 0 To FeatureCount() - 1
            SetProfilePreserveOverbanks(n)
        Next
    End Sub

    Public Sub SetProfilePreserveOverbanks(xsids As IList(Of Integer))
        For Each xsid As Integer In xsids
            SetProfilePreserveOverbanks(xsid)
        Next
    End Sub

    ''' <summary>
    ''' Same as SetProfilePreserveChannel, but limited to XSSubSet.OverBanksOnly.
    ''' </summary>
    Public Sub SetProfilePreserveOverbanks(xsid As Integer)

        Dim pi As New LinePreserverProfileInfo(Me, xsid, XSSubSet.OverBanksOnly)
        SetProfileProperties(xsid, pi)

        SetStationingOffset(xsid, 0.0F)
    End Sub

    ''' <summary>
    ''' Asks the profile info for a Profile and attaches the row's polyline as its MainCutLine;
    ''' returns Nothing when there is no profile info.
    ''' </summary>
    Public Function GetProfile(xsid As Integer) As Profile Implements IHasProfileProperties.GetProfile
        Dim pi As IProfileInfo = GetProfileProperties(xsid)
        If pi Is Nothing Then Return Nothing
        Dim pf As Profile = pi.GetProfile()
        If pf IsNot Nothing Then pf.MainCutLine = GetPolyline(xsid)
        Return pf
    End Function

    ''' <summary>
    ''' Wraps raw points in an InMemoryProfileInfo and applies the row's stationing offset to it
    ''' when one is set, keeping it consistent with the row's other stations.
    ''' </summary>
    Public Sub SetProfile(xsid As Integer, pf As Profile) Implements IHasProfileProperties.SetProfile
        Dim pi As New InMemoryProfileInfo(pf)
        Dim offset As Single = GetStationingOffset(xsid)
        If Not Single.IsNaN(offset) Then pi.SetStationingOffset(offset)
        SetProfileProperties(xsid, pi)
    End Sub

    Public Function GetProfileProperties(xsid As Integer) As IProfileInfo Implements IHasProfileProperties.GetProfileProperties
        Return TryCast(FeatureRow(xsid).Item(sProfile), IProfileInfo)
    End Function

    Public Sub SetProfileProperties(xsid As Integer, pfInfo As IProfileInfo) Implements IHasProfileProperties.SetProfileProperties
        FeatureRow(xsid).Item(sProfile) = pfInfo
    End Sub

    Public Function GetFrictionMode(xsid As Integer) As String
        Return TryCast(FeatureRow(xsid).Item(sFrictionMode), String)
    End Function

    Public Sub SetFrictionMode(xsid As Integer, fMode As String)
        FeatureRow(xsid).Item(sFrictionMode) = fMode
    End Sub

    Public Function GetDeckLowProperties(xsid As Integer) As IProfileInfo
        Return TryCast(FeatureRow(xsid).Item(sDeckLowStaElev), IProfileInfo)
    End Function

    Public Sub SetDeckLowProperties(xsid As Integer, pfInfo As IProfileInfo)
        FeatureRow(xsid).Item(sDeckLowStaElev) = pfInfo
    End Sub


    Public Function GetDeckHighProperties(xsid As Integer) As IProfileInfo
        Return TryCast(FeatureRow(xsid).Item(sDeckHighStaElev), IProfileInfo)
    End Function

    Public Sub SetDeckHighProperties(xsid As Integer, pfInfo As IProfileInfo)
        FeatureRow(xsid).Item(sDeckHighStaElev) = pfInfo
    End Sub
    Public Function GetRatingCurveProperties(xsid As Integer) As IProfileInfo
        Return TryCast(FeatureRow(xsid).Item(sRatingCurve), IProfileInfo)
    End Function

    Public Sub SetRatingCurveProperties(xsid As Integer, pfInfo As IProfileInfo)
        FeatureRow(xsid).Item(sRatingCurve) = pfInfo
    End Sub

    ''' <summary>
    ''' Station bounds taken from the row's profile info; ComputeFraction and ComputeM read them.
    ''' </summary>
    Private Function FirstStation(xsID As Integer) As Single
        Return GetProfileProperties(xsID).FirstStation
    End Function

    Private Function LastStation(xsID As Integer) As Single
        Return GetProfileProperties(xsID).LastStation
    End Function

    ''' <summary>
    ''' Returns the stored bank properties, first rebuilding and storing them when their stations no
    ''' longer match the bank columns, so edits to the columns are picked up on the next read. An
    ''' empty cell returns Nothing without a rebuild.
    ''' </summary>
    Public Function GetBankProperties(xsid As Integer) As BankProperties
        Dim bp As BankProperties = TryCast(FeatureRow(xsid).Item(sBankProperties), BankProperties)
        If bp IsNot Nothing AndAlso (bp.LeftBankStation <> GetLeftBankStation(xsid) OrElse bp.RightBankStation <> GetRightBankStation(xsid)) Then
            bp = CreateBankStationProperties(xsid, GetLeftBankStation(xsid), GetRightBankStation(xsid))
            SetBankPropertiesInternal(xsid, bp)
        End If

        Return bp
    End Function

    Public Function GetLeftBankStation(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sLBank, Single.NaN)
    End Function

    Private Sub SetLeftBankStation(xsid As Integer, sta As Single)
        FeatureRow(xsid).Item(sLBank) = sta
    End Sub


    Public Function GetRightBankStation(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sRBank, Single.NaN)
    End Function

    Private Sub SetRightBankStation(xsid As Integer, sta As Single)
        FeatureRow(xsid).Item(sRBank) = sta
    End Sub

    ''' <summary>
    ''' Keeps the properties object and the two bank columns in step by writing all three.
    ''' </summary>
    Public Sub SetBankStations(xsid As Integer, bprops As BankProperties)
        SetBankPropertiesInternal(xsid, bprops)
        SetLeftBankStation(xsid, bprops.LeftBankStation)
        SetRightBankStation(xsid, bprops.RightBankStation)
    End Sub

    ''' <summary>
    ''' Builds bank properties from two stations, including their positions along the cut line, and
    ''' stores them together with the columns.
    ''' </summary>
    Public Sub SetBankStations(xsid As Integer, leftBankSta As Single, rightBankSta As Single)
        SetBankStations(xsid, CreateBankStationProperties(xsid, leftBankSta, rightBankSta))
    End Sub

    Private Sub SetBankPropertiesInternal(xsid As Integer, bprops As BankProperties)
        FeatureRow(xsid).Item(sBankProperties) = bprops
    End Sub

    Public Function GetLeveeProperties(xsid As Integer) As LeveeProperties
        Return TryCast(FeatureRow(xsid).Item(sLeveeProperties), LeveeProperties)
    End Function

    ''' <summary>
    ''' Replaces the levee properties with ones computed from the current levee columns.
    ''' </summary>
    Public Sub ResetLeveeProperties(xsid As Integer)
        FeatureRow(xsid).Item(sLeveeProperties) = CreateLeveeProperties(xsid)
    End Sub


    Private Function GetLeftLevee(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sLLevee, Single.NaN)
    End Function

    Private Sub SetLeftLeveeStation(xsid As Integer, station As Single)
        FeatureRow(xsid).Item(sLLevee) = station
    End Sub

    Private Function GetLeftLeveeElev(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sLLeveeElev, Single.NaN)
    End Function

    Private Sub SetLeftLeveeElev(xsid As Integer, elev As Single)
        FeatureRow(xsid).Item(sLLeveeElev) = elev
    End Sub

    Private Function GetRightLevee(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sRLevee, Single.NaN)
    End Function

    Private Sub SetRightLeveeStation(xsid As Integer, station As Single)
        FeatureRow(xsid).Item(sRLevee) = station
    End Sub

    Private Function GetRightLeveeElev(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sRLeveeElev, Single.NaN)
    End Function

    Private Sub SetRightLeveeElev(xsid As Integer, elev As Single)
        FeatureRow(xsid).Item(sRLeveeElev) = elev
    End Sub

    ''' <summary>
    ''' A levee side exists only when both its station and its elevation are numbers. Its M value
    ''' comes from ComputeM, so the bank properties and profile info must already be set.
    ''' </summary>
    Private Function CreateLeveeProperties(xsIdx As Integer) As LeveeProperties
        Dim ans As New LeveeProperties

        FeatureTable()
        Dim leftSta As Single = GetLeftLevee(xsIdx)
        Dim leftElev As Single = GetLeftLeveeElev(xsIdx)

        If Single.IsNaN(leftSta) OrElse Single.IsNaN(leftElev) Then
            ans.LeftExists = False
        Else
            ans.LeftExists = True
            ans.LeftM = ComputeM(xsIdx, leftSta)
            ans.LeftStation = leftSta
            ans.LeftElevation = leftElev
        End If

        Dim rightSta As Single = GetRightLevee(xsIdx)
        Dim rightElev As Single = GetRightLeveeElev(xsIdx)
        If Single.IsNaN(rightSta) OrElse Single.IsNaN(rightElev) Then
            ans.RightExists = False
        Else
            ans.RightExists = True
            ans.RightM = ComputeM(xsIdx, rightSta)
            ans.RightStation = rightSta
            ans.RightElevation = rightElev
        End If

        Return ans
    End Function

    ''' <summary>
    ''' The reach-length and coefficient getters return NaN for an empty cell.
    ''' </summary>
    Public Function GetLeftOverbankLength(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sLengthLOB, Single.NaN)
    End Function

    Public Sub SetLeftOverbankLength(xsid As Integer, len As Single)
        FeatureRow(xsid).Item(sLengthLOB) = len
    End Sub


    Public Function GetRightOverbankLength(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sLengthROB, Single.NaN)
    End Function

    Public Sub SetRightOverbankLength(xsid As Integer, len As Single)
        FeatureRow(xsid).Item(sLengthROB) = len
    End Sub


    Public Function GetChannelLength(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sLengthChan, Single.NaN)
    End Function

    Public Sub SetChannelLength(xsid As Integer, len As Single)
        FeatureRow(xsid).Item(sLengthChan) = len
    End Sub

    Public Function GetContractionCoef(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sContractionCoef, Single.NaN)
    End Function
    Public Sub SetContractionCoef(xsid As Integer, coef As Single)
        FeatureRow(xsid).Item(sContractionCoef) = coef
    End Sub

    Public Function GetExpansionCoef(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sExpansionCoef, Single.NaN)
    End Function

    Public Sub SetExpansionCoef(xsid As Integer, coef As Single)
        FeatureRow(xsid).Item(sExpansionCoef) = coef
    End Sub

    Public Function GetUnsteadyContractionCoef(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sUSFContractionCoef, Single.NaN)
    End Function
    Public Sub SetUnsteadyContractionCoef(xsid As Integer, coef As Single)
        FeatureRow(xsid).Item(sUSFContractionCoef) = coef
    End Sub

    Public Function GetUnsteadyExpansionCoef(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sUSFExpansionCoef, Single.NaN)
    End Function
    Public Sub SetUnsteadyExpansionCoef(xsid As Integer, coef As Single)
        FeatureRow(xsid).Item(sUSFExpansionCoef) = coef
    End Sub

    Public Function GetMinorLossCoef(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sMinorLoss, Single.NaN)
    End Function

    Public Sub SetMinorLossCoef(xsid As Integer, coef As Single)
        FeatureRow(xsid).Item(sMinorLoss) = coef
    End Sub

    Public Function GetSkewCoef(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sSkew, Single.NaN)
    End Function

    Public Sub SetSkewCoef(xsid As Integer, coef As Single)
        FeatureRow(xsid).Item(sSkew) = coef
    End Sub

    Public Function GetRatingCurveHWCheck(xsid As Integer) As Boolean
        Return FeatureTable.GetBoolean(xsid, sRatingCurveHWCheck)
    End Function

    Public Sub SetRatingCurveHWCheck(xsid As Integer, hwCheck As Boolean)
        FeatureRow(xsid).Item(sRatingCurveHWCheck) = hwCheck
    End Sub

    Public Function GetManningsN(xsid As Integer) As Point2DCollection
        Return TryCast(FeatureRow(xsid).Item(sManningN), Point2DCollection)
    End Function

    Public Sub SetManningsN(xsid As Integer, p2d As Point2DCollection)
        FeatureRow(xsid).Item(sManningN) = p2d
    End Sub

    ''' <summary>
    ''' Integer settings default to 0, and Single settings to NaN, when the cell is empty.
    ''' </summary>
    Public Function GetHPVertSliceCount(xsid As Integer) As Integer
        Return FeatureTable.GetInteger(xsid, sHPVertSlices, 0)
    End Function

    Public Sub SetHPVertSliceCount(xsid As Integer, value As Integer)
        FeatureRow(xsid).Item(sHPVertSlices) = value
    End Sub

    Public Function GetHPStartElev(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sHPStartElev, Single.NaN)
    End Function

    Public Sub SetHPStartElev(xsid As Integer, value As Single)
        FeatureRow(xsid).Item(sHPStartElev) = value
    End Sub

    Public Function GetHPVertIncr(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sHPVertIncr, Single.NaN)
    End Function

    Public Sub SetHPVertIncr(xsid As Integer, value As Single)
        FeatureRow(xsid).Item(sHPVertIncr) = value
    End Sub

#Region "  These are all named the same thing! Differing only by name and order."
    Public Function GetHPLOBSlices(xsid As Integer) As Integer
        Return FeatureTable.GetInteger(xsid, sHPLOBSlices, 0)
    End Function

    Public Sub SetHPLOBSlices(xsid As Integer, value As Integer)
        FeatureRow(xsid).Item(sHPLOBSlices) = value
    End Sub

    Public Function GetHPChanSlices(xsid As Integer) As Integer
        Return FeatureTable.GetInteger(xsid, sHPChanSlices, 0)
    End Function

    Public Sub SetHPChanSlices(xsid As Integer, value As Integer)
        FeatureRow(xsid).Item(sHPChanSlices) = value
    End Sub

    Public Function GetHPROBSlices(xsid As Integer) As Integer
        Return FeatureTable.GetInteger(xsid, sHPROBSlices, 0)
    End Function

    Public Sub SetHPROBSlices(xsid As Integer, value As Integer)
        FeatureRow(xsid).Item(sHPROBSlices) = value
    End Sub
#End Region

#End Region

#Region " Cached Data Properties "

    Public Function GetDeckPreissman(xsid As Integer) As Boolean
        Return FeatureTable.GetBoolean(xsid, sDeckPreissmanSlot)
    End Function

    Public Sub SetDeckPreissman(xsid As Integer, value As Boolean)
        FeatureRow(xsid).Item(sDeckPreissmanSlot) = value
    End Sub

    ''' <summary>
    ''' Gets the R Value cached in the feature table.
    ''' </summary>
    ''' <param name="fid">FID of xs</param>
    Public Function GetRValueCached(fid As Integer) As Single
        ' Returns 0 when no ratio has been cached yet.
        Dim value As Object = FeatureRow(fid).Item(sRColName)
        If value Is Nothing OrElse IsDBNull(value) Then
            Return 0
        Else
            Return CSng(value)
        End If
    End Function

    Public Sub SetRValueCached(fid As Integer, rVal As Single)
        FeatureRow(fid).Item(sRColName) = rVal
    End Sub

    Public Function GetRValValid(fid As Integer) As Boolean
        ' Returns False when no flag has been stored, which makes GetRValue compute the ratio.
        Dim value As Object = FeatureRow(fid).Item(sRColNameValid)
        If value Is Nothing OrElse IsDBNull(value) Then
            Return False
        Else
            Return CType(value, Boolean)
        End If

    End Function

    Public Sub SetRValValid(fid As Integer, valid As Boolean)
        FeatureRow(fid).Item(sRColNameValid) = valid
    End Sub


    ''' <summary>
    ''' Uncached ratio of cut-line length to the profile's station span. Example: a 1050-long line
    ''' over stations 0 to 1000 gives 1.05. Returns NaN for an invalid polyline or a NaN result.
    ''' </summary>
    Public Function GetRValueQuick(fid As Integer) As Single
        Dim pline As Polyline = GetPolyline(fid)
        If Not RasMapperLib.Polyline.IsValidPolyline(pline) Then Return Single.NaN

        Dim bProfile As IProfileInfo = ProfileProperties(fid)
        Dim RVal1 As Single = CType(pline.Length() / (bProfile.LastStation() - bProfile.FirstStation()), Single)

        If Single.IsNaN(RVal1) Then Return Single.NaN
        Return RVal1
    End Function

    ''' <summary>
    ''' Returns the cached ratio once it has been marked valid. Otherwise it computes cut-line
    ''' length over profile length, caches both the value and the flag, and returns the value; a NaN
    ''' result is not cached.
    ''' </summary>
    Public Function GetRValue(fid As Integer) As Single

        If GetRValValid(fid) = False Then
            Dim pline As Polyline = GetPolyline(fid)
            If Not RasMapperLib.Polyline.IsValidPolyline(pline) Then
                Return Single.NaN
            End If

            Dim xsProfile As Profile = GetProfile(fid)

            Dim RVal As Single = CSng(pline.Length / (xsProfile.Length))

            If Single.IsNaN(RVal) Then Return Single.NaN
            SetRValueCached(fid, RVal)
            SetRValValid(fid, True)

            Return RVal
        Else
            Return GetRValueCached(fid)
        End If
    End Function

#End Region

#Region " Data Queries "

    ''' <summary>
    ''' Linear scan for an exact, case-sensitive match of all three names; index is set only when a
    ''' row is found, and Nothing is returned otherwise.
    ''' </summary>
    Public Function GetXSRow(river As String, reach As String, rs As String, Optional ByRef index As Integer = 0) As DataRow
        For n As Integer = 0 To FeatureCount() - 1
            If GetRiverName(n) = river AndAlso
               GetReachName(n) = reach AndAlso
               GetRiverStationName(n) = rs Then
                index = n
                Return FeatureRow(n)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Same scan as GetXSRow, but returns the row index, or -1.
    ''' </summary>
    Public Function FindXS(river As String, reach As String, rs As String) As Integer
        For n As Integer = 0 To FeatureCount() - 1
            If GetRiverName(n) = river AndAlso
               GetReachName(n) = reach AndAlso
               GetRiverStationName(n) = rs Then
                Return n
            End If
        Next

        Return -1
    End Function


#End Region

#Region " Indexer "
    ''' <summary>
    ''' Lookup helper built once from the table as it is at construction. Rows are grouped by river
    ''' station name, and a query checks only the rows with that name for river and reach. Rows
    ''' added or renamed afterwards are not reflected.
    ''' </summary>
    Public Class Indexer
        Private _dt As DataTable
        Private _RSDictionary As New Dictionary(Of String, List(Of Integer))

        Private _rivCol, _rchCol As Integer, _rsCol As Integer

        Public Sub New(xs As RASXS)
            _dt = xs.FeatureTable

            _rivCol = _dt.Columns.IndexOf("River")
            _rchCol = _dt.Columns.IndexOf("Reach")
            _rsCol = _dt.Columns.IndexOf("River Station")

            For n As Integer = 0 To _dt.Rows.Count - 1
                Dim RSName As String = Utilities.Form.DataRowItemToString(_dt.Rows(n), _rsCol)

                If Not _RSDictionary.ContainsKey(RSName) Then
                    _RSDictionary(RSName) = New List(Of Integer)
                End If

                _RSDictionary(RSName).Add(n)
            Next
        End Sub

        ''' <summary>
        ''' Returns the first matching row in table order, or -1.
        ''' </summary>
        Public Function GetXSFID(River As String, Reach As String, RS As String) As Integer
            Dim candidates As List(Of Integer) = Nothing
            If _RSDictionary.TryGetValue(RS, candidates) Then
                For Each n As Integer In candidates
                    Dim xsr As DataRow = _dt.Rows(n)
                    If Utilities.Form.DataRowItemToString(xsr, _rivCol) = River AndAlso Utilities.Form.DataRowItemToString(xsr, _rchCol) = Reach Then
                        Return n
                    End If
                Next
            End If
            Return -1
        End Function

    End Class
#End Region

#Region " Enumerators "
    ''' <summary>
    ''' Lazy iterators: each enumeration reads the rows again, so they reflect the current table.
    ''' </summary>
    Public Iterator Function ProfileProperties() As IEnumerable(Of IProfileInfo)
        For n As Integer = 0 To FeatureCount() - 1
            Yield GetProfileProperties(n)
        Next
    End Function

    Public Iterator Function DeckLowProfileProperties() As IEnumerable(Of IProfileInfo)
        For n As Integer = 0 To FeatureCount() - 1
            Yield GetDeckLowProperties(n)
        Next
    End Function

    Public Iterator Function DeckHighProfileProperties() As IEnumerable(Of IProfileInfo)
        For n As Integer = 0 To FeatureCount() - 1
            Yield GetDeckHighProperties(n)
        Next
    End Function

    Public Iterator Function RatingCurveProfileProperties() As IEnumerable(Of IProfileInfo)
        For n As Integer = 0 To FeatureCount() - 1
            Yield GetRatingCurveProperties(n)
        Next
    End Function

    ''' <summary>
    ''' Each element goes through GetBankProperties, so enumerating may rebuild stale properties.
    ''' </summary>
    Public Iterator Function BankProperties() As IEnumerable(Of BankProperties)
        For n As Integer = 0 To FeatureCount() - 1
            Yield GetBankProperties(n)
        Next
    End Function

    Public Iterator Function LeveeProperties() As IEnumerable(Of LeveeProperties)
        For n As Integer = 0 To FeatureCount() - 1
            Yield GetLeveeProperties(n)
        Next
    End Function
#End Region

    Public Function GetIsDefaultCenterline(fid As Integer) As Boolean
        Return FeatureTable().GetBoolean(fid, IsDefaultCenterline)
    End Function

    Public Sub SetIsDefaultCenterline(fid As Integer, value As Boolean)
        FeatureRow(fid).Item(IsDefaultCenterline) = value
    End Sub

    ''' <summary>
    ''' Creates the indexer on first use and hands it back through ByRef so repeated lookups can
    ''' share it.
    ''' </summary>
    Public Function FindXSIndexed(river As String, reach As String, rs As String, ByRef cachedIndexer As Indexer) As Integer
        If cachedIndexer Is Nothing Then cachedIndexer = New Indexer(Me)
        Return cachedIndexer.GetXSFID(river, reach, rs)
    End Function

    ''' <summary>
    ''' Clears the names and the computed station, leaving the row unassigned to any river.
    ''' </summary>
    Public Sub ClearRRRSColumns(fID As Integer)
        SetRiverName(fID, "")
        SetReachName(fID, "")
        SetRiverStationName(fID, "")
        SetRiverStationComputed(fID, Double.NaN)
    End Sub

    ''' <summary>
    ''' Turns an index within a reach into a row by adding the reach's first row; this matches only
    ''' when the reach's rows are contiguous and in order.
    ''' </summary>
    Public Function GetRiverStationName(river As String, reach As String, xsIDWithinReach As Integer) As String
        Dim rrxs As RiverReachXSData = GetRiverReachXSData(river, reach)
        Return GetRiverStationName(xsIDWithinReach + rrxs.FirstXS)
    End Function
End Class
