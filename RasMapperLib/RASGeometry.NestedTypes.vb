' These nested helpers of RASGeometry do four jobs: match layer XML elements and river-map objects
' by name, filter structure child-table rows, forward GDAL progress, and build per-cell elevations
' and Manning's n spans for cross sections. The row filters turn each row into a structure index
' and fixed structure type and leave the yes/no decision to a caller-supplied StructureFilter
' delegate. XSElevationBlender writes blended profile elevations into the Elevations array of a
' shared XSCellElevations. The Manning's n classes form a chain, segment cells to station to cross
' section to ManningsNGridData, or tile to ManningsNGridData, so every stage writes into the same
' shared dictionaries. Most copy constructors copy references only and leave some link fields
' unset, so those links must be assigned on the copy before its methods run.
Imports Geospatial
Imports Geospatial.GDALAssist
Imports Geospatial.VectorAssist
Imports H5Assist
Imports RasMapperLib.Mapping
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Xml

Partial Public Class RASGeometry
  Inherits Layer

  Partial Friend NotInheritable Class LayerTypeNameMatcher

    Public TypeName As String

    ''' <summary>
    ''' The type name read from the XML must not be Nothing, since Equals is called on it. The
    ''' comparison is ordinal and ignores case, so "abc" matches "ABC".
    ''' </summary>
    Friend Function Matches(lyrxml As XmlElement) As Boolean
      Return Layer.GetTypeNameFromXML(lyrxml).Equals(TypeName, StringComparison.OrdinalIgnoreCase)
    End Function

  End Class

  Friend NotInheritable Class LayerNameMatcher

    Public LayerName As String

    ''' <summary>
    ''' A Nothing source leaves LayerName as Nothing. Strings are immutable, so sharing the
    ''' reference is the same as copying the name.
    ''' </summary>
    Public Sub New(other As LayerNameMatcher)
      If other IsNot Nothing Then
        LayerName = other.LayerName
      End If
    End Sub

    ''' <summary>
    ''' Compares the layer name read from the XML node ordinally, ignoring case, the same way the
    ''' type name matcher does.
    ''' </summary>
    Friend Function Matches(node As XmlElement) As Boolean
      Return Layer.GetLayerNameFromXML(node).Equals(LayerName, StringComparison.OrdinalIgnoreCase)
    End Function

  End Class

  ''' <summary>
  ''' Each filter reads one DataRow of a structure child table, finds the index of its owning
  ''' structure, and returns what StructureFilter says for that index and the structure type the
  ''' method name fixes.
  ''' </summary>
  Friend NotInheritable Class StructureChildRowFilters

    ''' <summary>
    ''' Must be set before any filter runs. It receives a structure index, or -1 when a group ID is
    ''' out of range, together with the structure type.
    ''' </summary>
    Public StructureFilter As Func(Of Integer, StructureLayer.StructureType, Boolean)

    ''' <summary>
    ''' Only the filters that resolve rows through a group ID read this, to look up CulvertGroups or
    ''' GateGroups.
    ''' </summary>
    Public Geometry As RASGeometry

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Group rows carry the owning Structure ID directly. There is no DBNull check here, so the
    ''' column must hold a value or CInt throws.
    ''' </summary>
    Friend Function BridgeCulvertGroupFilter(row As DataRow) As Boolean
      Dim structureId As Integer = CInt(row("Structure ID"))
      Return StructureFilter.Invoke(structureId, StructureLayer.StructureType.Bridge)
    End Function

    ''' <summary>
    ''' A row with no group ID passes without consulting StructureFilter. Otherwise its group is
    ''' looked up in CulvertGroups to find the owning structure.
    ''' </summary>
    Friend Function BridgeCulvertBarrelFilter(row As DataRow) As Boolean
      If IsDBNull(row("Group ID")) Then
        Return True
      Else
        Dim structureIdx As Integer = -1
        Dim groupId As Integer = CInt(row("Group ID"))
        ' The group ID is range-checked before the lookup. An out-of-range ID passes -1 to StructureFilter.
        If groupId < Geometry.CulvertGroups.FeatureCount() AndAlso groupId >= 0 Then
          structureIdx = Geometry.CulvertGroups.TryGetStructureIndex(groupId)
        End If
        Return StructureFilter.Invoke(structureIdx, StructureLayer.StructureType.Bridge)
      End If
    End Function

    ''' <summary>
    ''' Same direct Structure ID lookup as the bridge group filter, but tested as an Inline
    ''' structure.
    ''' </summary>
    Friend Function InlineGateGroupFilter(row As DataRow) As Boolean
      Dim structureId As Integer = CInt(row("Structure ID"))
      Return StructureFilter.Invoke(structureId, StructureLayer.StructureType.Inline)
    End Function

    ''' <summary>
    ''' Gate openings resolve through GateGroups, not CulvertGroups. With three gate groups, a group
    ''' ID of 3 or -1 skips the lookup and passes -1 to StructureFilter.
    ''' </summary>
    Friend Function InlineGateOpeningFilter(row As DataRow) As Boolean
      If IsDBNull(row("Group ID")) Then
        Return True
      Else
        Dim structureIdx As Integer = -1
        Dim groupId As Integer = CInt(row("Group ID"))
        If groupId < Geometry.GateGroups.FeatureCount() AndAlso groupId >= 0 Then
          structureIdx = Geometry.GateGroups.TryGetStructureIndex(groupId)
        End If
        Return StructureFilter.Invoke(structureIdx, StructureLayer.StructureType.Inline)
      End If
    End Function

    ''' <summary>
    ''' Direct Structure ID lookup tested as Inline. The column must not be DBNull.
    ''' </summary>
    Friend Function InlineCulvertGroupFilter(row As DataRow) As Boolean
      Dim structureId As Integer = CInt(row("Structure ID"))
      Return StructureFilter.Invoke(structureId, StructureLayer.StructureType.Inline)
    End Function

    ''' <summary>
    ''' Same as the bridge barrel filter, with CulvertGroups, but tested as Inline.
    ''' </summary>
    Friend Function InlineCulvertBarrelFilter(row As DataRow) As Boolean
      If IsDBNull(row("Group ID")) Then
        Return True
      Else
        Dim structureIdx As Integer = -1
        Dim groupId As Integer = CInt(row("Group ID"))
        If groupId < Geometry.CulvertGroups.FeatureCount() AndAlso groupId >= 0 Then
          structureIdx = Geometry.CulvertGroups.TryGetStructureIndex(groupId)
        End If
        Return StructureFilter.Invoke(structureIdx, StructureLayer.StructureType.Inline)
      End If
    End Function

    ''' <summary>
    ''' Outlet rows carry the Structure ID directly, and a DBNull ID lets the row pass unfiltered.
    ''' </summary>
    Friend Function InlineOutletFilter(row As DataRow) As Boolean
      If IsDBNull(row("Structure ID")) Then
        Return True
      Else
        Dim structureId As Integer = CInt(row("Structure ID"))
        Return StructureFilter.Invoke(structureId, StructureLayer.StructureType.Inline)
      End If
    End Function

    ''' <summary>
    ''' The lateral filters mirror the inline filters one for one, using the Lateral structure type.
    ''' </summary>
    Friend Function LateralGateGroupFilter(row As DataRow) As Boolean
      Dim structureId As Integer = CInt(row("Structure ID"))
      Return StructureFilter.Invoke(structureId, StructureLayer.StructureType.Lateral)
    End Function

    Friend Function LateralGateOpeningFilter(row As DataRow) As Boolean
      If IsDBNull(row("Group ID")) Then
        Return True
      Else
        Dim structureIdx As Integer = -1
        Dim groupId As Integer = CInt(row("Group ID"))
        If groupId < Geometry.GateGroups.FeatureCount() AndAlso groupId >= 0 Then
          structureIdx = Geometry.GateGroups.TryGetStructureIndex(groupId)
        End If
        Return StructureFilter.Invoke(structureIdx, StructureLayer.StructureType.Lateral)
      End If
    End Function

    Friend Function LateralCulvertGroupFilter(row As DataRow) As Boolean
      Dim structureId As Integer = CInt(row("Structure ID"))
      Return StructureFilter.Invoke(structureId, StructureLayer.StructureType.Lateral)
    End Function

    Friend Function LateralCulvertBarrelFilter(row As DataRow) As Boolean
      If IsDBNull(row("Group ID")) Then
        Return True
      Else
        Dim structureIdx As Integer = -1
        Dim groupId As Integer = CInt(row("Group ID"))
        If groupId < Geometry.CulvertGroups.FeatureCount() AndAlso groupId >= 0 Then
          structureIdx = Geometry.CulvertGroups.TryGetStructureIndex(groupId)
        End If
        Return StructureFilter.Invoke(structureIdx, StructureLayer.StructureType.Lateral)
      End If
    End Function

    Friend Function LateralOutletFilter(row As DataRow) As Boolean
      If IsDBNull(row("Structure ID")) Then
        Return True
      Else
        Dim structureId As Integer = CInt(row("Structure ID"))
        Return StructureFilter.Invoke(structureId, StructureLayer.StructureType.Lateral)
      End If
    End Function

    ''' <summary>
    ''' The connection filters mirror the inline filters one for one, using the Connection structure
    ''' type.
    ''' </summary>
    Friend Function ConnectionGateGroupFilter(row As DataRow) As Boolean
      Dim structureId As Integer = CInt(row("Structure ID"))
      Return StructureFilter.Invoke(structureId, StructureLayer.StructureType.Connection)
    End Function

    Friend Function ConnectionGateOpeningFilter(row As DataRow) As Boolean
      If IsDBNull(row("Group ID")) Then
        Return True
      Else
        Dim structureIdx As Integer = -1
        Dim groupId As Integer = CInt(row("Group ID"))
        If groupId < Geometry.GateGroups.FeatureCount() AndAlso groupId >= 0 Then
          structureIdx = Geometry.GateGroups.TryGetStructureIndex(groupId)
        End If
        Return StructureFilter.Invoke(structureIdx, StructureLayer.StructureType.Connection)
      End If
    End Function

    Friend Function ConnectionCulvertGroupFilter(row As DataRow) As Boolean
      Dim structureId As Integer = CInt(row("Structure ID"))
      Return StructureFilter.Invoke(structureId, StructureLayer.StructureType.Connection)
    End Function

    Friend Function ConnectionCulvertBarrelFilter(row As DataRow) As Boolean
      If IsDBNull(row("Group ID")) Then
        Return True
      Else
        Dim structureIdx As Integer = -1
        Dim groupId As Integer = CInt(row("Group ID"))
        If groupId < Geometry.CulvertGroups.FeatureCount() AndAlso groupId >= 0 Then
          structureIdx = Geometry.CulvertGroups.TryGetStructureIndex(groupId)
        End If
        Return StructureFilter.Invoke(structureIdx, StructureLayer.StructureType.Connection)
      End If
    End Function

    Friend Function ConnectionOutletFilter(row As DataRow) As Boolean
      If IsDBNull(row("Structure ID")) Then
        Return True
      Else
        Dim structureId As Integer = CInt(row("Structure ID"))
        Return StructureFilter.Invoke(structureId, StructureLayer.StructureType.Connection)
      End If
    End Function

  End Class

  ''' <summary>
  ''' Association must be set before CreateLandCoverLayer is called. Each call builds a new
  ''' LandCoverLayer from the association's absolute file name, and nothing is cached between calls.
  ''' </summary>
  Friend NotInheritable Class LandCoverLayerFactory

    Public Association As GeometryAssociation

    Public Sub New()
    End Sub

    Friend Function CreateLandCoverLayer() As LandCoverLayer
      Return New LandCoverLayer(Association.AbsoluteFilename, LandCoverLayer.LandCoverType.LandCover)
    End Function

  End Class

  Friend NotInheritable Class GDALProgressForwarder

    ''' <summary> So we can compute a meaningful progress % when reporting out </summary>
    Public Tracker As GDALProgressTracker

    Public Reporter As Utility.Progress.ProgressReporter

    ''' <summary>
    ''' Both references are shared, so a copy and its source feed the same tracker state and report
    ''' to the same reporter.
    ''' </summary>
    Public Sub New(other As GDALProgressForwarder)
      If other IsNot Nothing Then
        Tracker = other.Tracker
        Reporter = other.Reporter
      End If
    End Sub

    ''' <summary>
    ''' GDAL output is fed in one character at a time. Tracker returns a value only when the
    ''' characters seen so far yield a percentage, and a Nothing result sends no report. Both
    ''' Tracker and Reporter must be set first.
    ''' </summary>
    Friend Sub OnOutputChar(c As Char)
      Dim percent As Integer? = Tracker.ParseGDALStdOut(c)
      If percent.HasValue Then
        Reporter.ReportProgress(percent.Value)
      End If
    End Sub

  End Class

  ''' <summary>
  ''' Carries the per-cell output of an elevation blend and what the blend needs to compute
  ''' stations.
  ''' </summary>
  Friend NotInheritable Class XSCellElevations
    ''' <summary>
    ''' Read by BlendCell. When set, points whose |m| is 0.999999 or more are blended too.
    ''' </summary>
    Public IncludeEnds As Boolean
    Public XSLayer As RASXS
    ''' <summary>
    ''' Indexed by the cell index passed to BlendCell. A value of -9999 marks a cell that has not
    ''' been written yet.
    ''' </summary>
    Public Elevations As Single()

    ''' <summary>
    ''' Elevations is an array, so a copy shares the same elevations with the source. A write through
    ''' either is seen by both.
    ''' </summary>
    Public Sub New(other As XSCellElevations)
      If other IsNot Nothing Then
        IncludeEnds = other.IncludeEnds
        XSLayer = other.XSLayer
        Elevations = other.Elevations
      End If
    End Sub

  End Class

  ''' <summary>
  ''' Blends elevations between two cross sections. The XS IDs choose which cross section in
  ''' Target.XSLayer turns m into a station, and the matching profile turns that station into an
  ''' elevation.
  ''' </summary>
  Friend NotInheritable Class XSElevationBlender

    Public FirstXSID As Integer, SecondXSID As Integer

    Public FirstProfile As Profile
    Public SecondProfile As Profile

    Public Target As XSCellElevations

    Public CellAction As Action(Of Integer, Single, Single)

    ''' <summary>
    ''' Target and CellAction are not copied and must be assigned before BlendCell is called.
    ''' </summary>
    Public Sub New(other As XSElevationBlender)
      If other IsNot Nothing Then
        FirstXSID = other.FirstXSID
        SecondXSID = other.SecondXSID
        FirstProfile = other.FirstProfile
        SecondProfile = other.SecondProfile
      End If
    End Sub

    ''' <summary>
    ''' Blends the elevations of profiles FirstProfile and SecondProfile at station m, weighting by z. With z = 0.25,
    ''' elev1 = 10 and elev2 = 20, the result is 2.5 + 15 = 17.5.
    ''' </summary>
    Friend Sub BlendCell(i As Integer, z As Single, m As Single)
      ' When |m| is 0.999999 or more, the point is skipped unless Target.IncludeEnds is set.
      If Target.IncludeEnds OrElse Math.Abs(m) < 0.999999F Then
        ' The same m gives a station on each cross section, so both elevations are sampled at
        ' corresponding positions.
        Dim sta1 As Single = Target.XSLayer.ComputeStationWithCenterlineZeroValue(FirstXSID, m)
        Dim sta2 As Single = Target.XSLayer.ComputeStationWithCenterlineZeroValue(SecondXSID, m)
        Dim elev1 As Single = CSng(FirstProfile.InterpolateY(sta1))
        Dim elev2 As Single = CSng(SecondProfile.InterpolateY(sta2))
        ' z weights the first profile. z = 1 uses only FirstProfile and z = 0 uses only
        ' SecondProfile.
        Dim elev As Single = elev1 * z + elev2 * (1.0F - z)
        ' The first write replaces the -9999 sentinel. Later writes keep the lower value, so if a
        ' cell holds 12 and the new blend is 17.5, 12 stays.
        If Target.Elevations(i) = -9999.0F Then
          Target.Elevations(i) = elev
          Return
        End If
        Target.Elevations(i) = Math.Min(Target.Elevations(i), elev)
      End If
    End Sub

  End Class

  ''' <summary>
  ''' Junction must be set before Matches is called. The names are compared with the VB = operator,
  ''' unlike the explicit ordinal ignore-case comparison the layer matchers use.
  ''' </summary>
  Friend NotInheritable Class JunctionNameMatcher
    Public Junction As Mapping.RiverMap.Junction

    Public Sub New(other As JunctionNameMatcher)
      If other IsNot Nothing Then
        Junction = other.Junction
      End If
    End Sub

    Friend Function Matches(jj As Mapping.RiverMap.Junction) As Boolean
      Return jj.Name = Junction.Name
    End Function

  End Class

  ''' <summary>
  ''' Holds the four names one reach link is identified by. Each Matches method compares one kind of
  ''' river-map object against one of these names with the VB = operator.
  ''' </summary>
  Friend NotInheritable Class ReachLinkNameMatcher
    Public RiverName As String
    Public ReachName As String
    Public UpstreamName As String
    Public DownstreamName As String

    Public Sub New(other As ReachLinkNameMatcher)
      If other IsNot Nothing Then
        RiverName = other.RiverName
        ReachName = other.ReachName
        UpstreamName = other.UpstreamName
        DownstreamName = other.DownstreamName
      End If
    End Sub

    ''' <summary>
    ''' A river matches on name alone, and a reach matches only on its own name, not its river's
    ''' name.
    ''' </summary>
    Friend Function MatchesRiver(river As Mapping.RiverMap.River) As Boolean
      Return river.Name = RiverName
    End Function

    Friend Function MatchesReach(reach As Mapping.RiverMap.Reach) As Boolean
      Return reach.Name = ReachName
    End Function

    Friend Function MatchesUpstreamJunction(jj As Mapping.RiverMap.Junction) As Boolean
      Return jj.Name = UpstreamName
    End Function

    ''' <summary>
    ''' UpstreamName and DownstreamName are each compared against both junction and 2D connection names, so either kind
    ''' can match.
    ''' </summary>
    Friend Function MatchesUpstreamConnection(jj As Mapping.RiverMap.D2Connection) As Boolean
      Return jj.Name = UpstreamName
    End Function

    Friend Function MatchesDownstreamJunction(jj As Mapping.RiverMap.Junction) As Boolean
      Return jj.Name = DownstreamName
    End Function

    Friend Function MatchesDownstreamConnection(jj As Mapping.RiverMap.D2Connection) As Boolean
      Return jj.Name = DownstreamName
    End Function

  End Class

  ''' <summary>
  ''' Reach must be set, along with its River. Both methods compare river names only, so any reach
  ''' whose river has the same name passes either test, whatever its direction.
  ''' </summary>
  Friend NotInheritable Class SameRiverReachMatcher
    Public Reach As Mapping.RiverMap.Reach

    Public Sub New(other As SameRiverReachMatcher)
      If other IsNot Nothing Then
        Reach = other.Reach
      End If
    End Sub

    Friend Function MatchesUSReach(rr As Mapping.RiverMap.Reach) As Boolean
      Return rr.River.Name = Reach.River.Name
    End Function

    Friend Function MatchesDSReach(rr As Mapping.RiverMap.Reach) As Boolean
      Return rr.River.Name = Reach.River.Name
    End Function

  End Class

  ''' <summary>
  ''' The Strip methods forward to StreamMtoStripM.MStrip and have the same shape as the Func(Of
  ''' PointM, Double) fields.
  ''' </summary>
  Friend NotInheritable Class OverbankMStrippers
    Public LeftStripper As RASXSInterpolationSurface.StreamMtoStripM
    Public RightStripper As RASXSInterpolationSurface.StreamMtoStripM

    Public LeftMFunction As Func(Of PointM, Double)
    Public RightMFunction As Func(Of PointM, Double)

    ''' <summary>
    ''' LeftMFunction and RightMFunction are not copied and must be set separately.
    ''' </summary>
    Public Sub New(other As OverbankMStrippers)
      If other IsNot Nothing Then
        LeftStripper = other.LeftStripper
        RightStripper = other.RightStripper
      End If
    End Sub

    Friend Function StripLeftM(ptm As PointM) As Double
      Return LeftStripper.MStrip(ptm)
    End Function

    Friend Function StripRightM(ptm As PointM) As Double
      Return RightStripper.MStrip(ptm)
    End Function

  End Class

  ''' <summary>
  ''' The shared accumulator for Manning's n gridding. CellSegments maps a raster cell index to the
  ''' segment records that touch it, and NValuesByXS maps a cross-section index to its station
  ''' spans.
  ''' </summary>
  Friend NotInheritable Class ManningsNGridData
    Public Raster As RasterM
    Public CellSegments As Dictionary(Of Integer, List(Of Terrain.PolylineSegmentStartStation))
    Public CellLandCover() As Integer 'LandCover
    Public FinalNLayer As FinalNValueLayer
    Public NValuesByXS As Dictionary(Of Integer, List(Of ManningsNInfo))

    ''' <summary>
    ''' Every field is a reference, so a copy writes into the same dictionaries and land cover array
    ''' as its source.
    ''' </summary>
    Public Sub New(other As ManningsNGridData)
      If other IsNot Nothing Then
        Raster = other.Raster
        CellSegments = other.CellSegments
        CellLandCover = other.CellLandCover
        FinalNLayer = other.FinalNLayer
        NValuesByXS = other.NValuesByXS
      End If
    End Sub
  End Class

  ''' <summary>
  ''' Ties one cross-section index to the shared grid data that its segments write into.
  ''' </summary>
  Friend NotInheritable Class ManningsNCrossSection
    Public XSIndex As Integer
    Public GridData As ManningsNGridData

    ''' <summary>
    ''' GridData is not copied and must be set before use.
    ''' </summary>
    Public Sub New(other As ManningsNCrossSection)
      If other IsNot Nothing Then
        XSIndex = other.XSIndex
      End If
    End Sub
  End Class

  Friend NotInheritable Class ManningsNSegmentCells

    Public SegmentIndex As Integer

    Public Station As ManningsNSegmentStation

    ''' <summary>
    ''' Station is not copied and must be set before AddToCell is called.
    ''' </summary>
    Public Sub New(other As ManningsNSegmentCells)
      If other IsNot Nothing Then
        SegmentIndex = other.SegmentIndex
      End If
    End Sub

    ''' <summary>
    ''' Station, Station.CrossSection and its GridData must all be set. Indices outside 0 to
    ''' CellMaxIndex inclusive are dropped silently, so with CellMaxIndex 99 both -1 and 100 are
    ''' ignored.
    ''' </summary>
    Friend Sub AddToCell(cellIdx As Integer)
      If cellIdx >= 0 AndAlso cellIdx <= Station.CrossSection.GridData.Raster.CellMaxIndex() Then
        If Not Station.CrossSection.GridData.CellSegments.ContainsKey(cellIdx) Then
          ' A cell's list is created the first time any segment touches it. Each record stores the
          ' cross-section index, the segment index and the segment's start station.
          Station.CrossSection.GridData.CellSegments(cellIdx) = New List(Of Terrain.PolylineSegmentStartStation)()
        End If
        Station.CrossSection.GridData.CellSegments(cellIdx).Add(New Terrain.PolylineSegmentStartStation(Station.CrossSection.XSIndex, SegmentIndex, Station.StartStation))
      End If
    End Sub

  End Class

  ''' <summary>
  ''' CrossSection is not copied by the constructor and must be set before a ManningsNSegmentCells
  ''' uses this station.
  ''' </summary>
  Friend NotInheritable Class ManningsNSegmentStation

    Public StartStation As Double

    Public CrossSection As ManningsNCrossSection

    Public Sub New(other As ManningsNSegmentStation)
      If other IsNot Nothing Then
        StartStation = other.StartStation
      End If
    End Sub

  End Class

  ''' <summary>
  ''' TileRaster serves both as a per-cell Boolean mask, through its indexer, and as the source of
  ''' cell bounds and cell indices in SplitOverCell.
  ''' </summary>
  Friend NotInheritable Class ManningsNTile
    Public TileRaster As RasterM

    Public GridData As ManningsNGridData

    ''' <summary>
    ''' GridData is not copied and must be set before use.
    ''' </summary>
    Public Sub New(other As ManningsNTile)
      If other IsNot Nothing Then
        TileRaster = other.TileRaster
      End If
    End Sub

  End Class

  Friend NotInheritable Class ManningsNSegmentSplitter
    Public Segment As SegmentM
    Public StartStation As Double '<| cumulative station upstream of this segment
    Public XSIndex As Integer

    Public Tile As ManningsNTile

    ''' <summary>
    ''' Tile is not copied and must be set before SplitOverCell is called.
    ''' </summary>
    Public Sub New(other As ManningsNSegmentSplitter)
      If other IsNot Nothing Then
        Segment = other.Segment
        StartStation = other.StartStation
        XSIndex = other.XSIndex
      End If
    End Sub

    ''' <summary>
    ''' Splits Segment over one raster cell and records the span it covers with that cell's land
    ''' cover and n value, keyed by XSIndex. Cells for which TileRaster(row, col) is False are skipped.
    ''' </summary>
    Friend Sub SplitOverCell(row As Integer, col As Integer)
      ' Output variables filled by Intersects. Only fracThis, the fraction along Segment, is used
      ' afterwards.
      Dim intX As Double, intY As Double, fracThis As Double, fracOther As Double
      If Tile.TileRaster(row, col) Then
        Dim cellIdx As Integer = Tile.TileRaster.CellIndex(row, col)
        ' CellLandCover is indexed by raster cell index, so it must hold one land cover code per cell of
        ' TileRaster.
        Dim landCover As Integer = Tile.GridData.CellLandCover(cellIdx)
        ' The corners run lower-left, upper-left, upper-right, lower-right. The four edges follow
        ' that order, and the polygon closes by repeating ll.
        Dim ll As New PointM(Tile.TileRaster.CellMinX(col), Tile.TileRaster.CellMinY(row))
        Dim ul As New PointM(Tile.TileRaster.CellMinX(col), Tile.TileRaster.CellMaxY(row))
        Dim ur As New PointM(Tile.TileRaster.CellMaxX(col), Tile.TileRaster.CellMaxY(row))
        Dim lr As New PointM(Tile.TileRaster.CellMaxX(col), Tile.TileRaster.CellMinY(row))
        Dim cellEdges As New List(Of SegmentM)
        cellEdges.Add(New SegmentM(ll, ul))
        cellEdges.Add(New SegmentM(ul, ur))
        cellEdges.Add(New SegmentM(ur, lr))
        cellEdges.Add(New SegmentM(lr, ll))
        Dim pts As New PointMs()
        pts.Add(ll)
        pts.Add(ul)
        pts.Add(ur)
        pts.Add(lr)
        pts.Add(ll)
        Dim cellPoly As New Polygon(pts)
        pts = New PointMs()
        pts.Add(Segment.A)
        pts.Add(Segment.B)
        Dim segLine As New Polyline(pts)
        Dim stations As New List(Of Double)
        For Each edge As SegmentM In cellEdges
          If Segment.Intersects(edge, intX, intY, fracThis, fracOther, 0.000001) Then
            ' Crossing stations are measured from the start of the whole line: StartStation plus the
            ' fraction along this segment. With StartStation = 100, a length of 20 and fracThis = 0.25, the
            ' station is 105.
            Dim sta As Double = StartStation + Segment.Length * fracThis
            stations.Add(sta)
          End If
        Next
        ' With two or more crossings, the first two bound the span and any others are ignored.
        ' With one crossing, the segment enters or leaves the cell, so the endpoint inside the
        ' cell supplies the other bound: for StartStation 100, length 20 and a crossing at 105,
        ' the span is 100 to 105 if A is inside, otherwise 105 to 120.
        If stations.Count > 0 Then
          Dim otherSta As Double = 0
          Dim firstSta As Double = stations(0)
          If stations.Count > 1 Then
            otherSta = stations(1)
          ElseIf cellPoly.Contains(Segment.A) Then
            otherSta = StartStation
          Else
            otherSta = StartStation + Segment.Length
          End If
          ' Edges are visited in a fixed order, not along the segment, so the two stations are
          ' sorted into start and end.
          Dim startSta As Double = Math.Min(firstSta, otherSta)
          Dim endSta As Double = Math.Max(firstSta, otherSta)
          If startSta > endSta Then
            startSta = endSta
          End If
          Dim cellInfo As ManningsNInfo
          cellInfo.StartSta = startSta
          cellInfo.EndSta = endSta
          cellInfo.LandCover = landCover
          ' The n value is read from FinalNLayer's table using the cell's land cover code.
          ' Override is set to -1 on every span created here.
          cellInfo.nValue = Tile.GridData.FinalNLayer.GetManningsFromTable(landCover, -1)
          cellInfo.Override = -1
          ' One list per XSIndex is created on first use, and spans are appended in the order cells
          ' are visited.
          If Not Tile.GridData.NValuesByXS.ContainsKey(XSIndex) Then
            Tile.GridData.NValuesByXS(XSIndex) = New List(Of ManningsNInfo)()
          End If
          Tile.GridData.NValuesByXS(XSIndex).Add(cellInfo)
          Return
        End If
        ' No edge was crossed, so the segment lies wholly inside the cell and is recorded as one
        ' full span, or wholly outside and nothing is recorded.
        If cellPoly.Contains(segLine) Then
          Dim segInfo As ManningsNInfo
          segInfo.StartSta = StartStation
          segInfo.EndSta = StartStation + Segment.Length
          segInfo.LandCover = landCover
          segInfo.nValue = Tile.GridData.FinalNLayer.GetManningsFromTable(landCover, -1)
          segInfo.Override = -1
          If Not Tile.GridData.NValuesByXS.ContainsKey(XSIndex) Then
            Tile.GridData.NValuesByXS(XSIndex) = New List(Of ManningsNInfo)()
          End If
          Tile.GridData.NValuesByXS(XSIndex).Add(segInfo)
        End If
      End If
    End Sub

  End Class

  ''' <summary>
  ''' A value type. The spans above are declared without New, and every field is assigned before the
  ''' value is copied into the list.
  ''' </summary>
  Public Structure ManningsNInfo
    Public StartSta As Double 'RAS Unit Stations
    Public EndSta As Double
    Public LandCover As Integer
    Public Override As Integer
    Public nValue As Single
  End Structure

End Class
