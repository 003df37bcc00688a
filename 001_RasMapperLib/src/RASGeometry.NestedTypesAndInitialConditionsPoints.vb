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

  Partial Friend NotInheritable Class ir

    Public bla As String

    ''' <summary>
    ''' Type names match case-insensitively.
    ''' </summary>
    Friend Function blb(lyrxml As XmlElement) As Boolean
      Return Layer.GetTypeNameFromXML(lyrxml).Equals(bla, StringComparison.OrdinalIgnoreCase)
    End Function

  End Class

  Friend NotInheritable Class it

    Public blc As String

    Public Sub New(other As it)
      If other IsNot Nothing Then
        blc = other.blc
      End If
    End Sub

    ''' <summary>
    ''' Layer names match case-insensitively.
    ''' </summary>
    Friend Function bld(node As XmlElement) As Boolean
      Return Layer.GetLayerNameFromXML(node).Equals(blc, StringComparison.OrdinalIgnoreCase)
    End Function

  End Class

  Friend NotInheritable Class iu

    Public ble As Func(Of Integer, StructureLayer.StructureType, Boolean)

    Public blf As RASGeometry

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Structure ID must not be DBNull here, because CInt throws on DBNull.
    ''' </summary>
    Friend Function blg(row As DataRow) As Boolean
      Dim structureId As Integer = CInt(row("Structure ID"))
      Return ble.Invoke(structureId, StructureLayer.StructureType.Bridge)
    End Function

    Friend Function blh(row As DataRow) As Boolean
      ' A row with no group is kept.
      If IsDBNull(row("Group ID")) Then
        Return True
      Else
        Dim structureIdx As Integer = -1
        Dim groupId As Integer = CInt(row("Group ID"))
        ' The group ID is range-checked before the lookup. An out-of-range ID passes -1 to ble.
        If groupId < blf.CulvertGroups.FeatureCount() AndAlso groupId >= 0 Then
          structureIdx = blf.CulvertGroups.TryGetStructureIndex(groupId)
        End If
        Return ble.Invoke(structureIdx, StructureLayer.StructureType.Bridge)
      End If
    End Function

    Friend Function bli(row As DataRow) As Boolean
      Dim structureId As Integer = CInt(row("Structure ID"))
      Return ble.Invoke(structureId, StructureLayer.StructureType.Inline)
    End Function

    Friend Function blj(row As DataRow) As Boolean
      If IsDBNull(row("Group ID")) Then
        Return True
      Else
        Dim structureIdx As Integer = -1
        Dim groupId As Integer = CInt(row("Group ID"))
        If groupId < blf.GateGroups.FeatureCount() AndAlso groupId >= 0 Then
          structureIdx = blf.GateGroups.TryGetStructureIndex(groupId)
        End If
        Return ble.Invoke(structureIdx, StructureLayer.StructureType.Inline)
      End If
    End Function

    Friend Function blk(row As DataRow) As Boolean
      Dim structureId As Integer = CInt(row("Structure ID"))
      Return ble.Invoke(structureId, StructureLayer.StructureType.Inline)
    End Function

    Friend Function bll(row As DataRow) As Boolean
      If IsDBNull(row("Group ID")) Then
        Return True
      Else
        Dim structureIdx As Integer = -1
        Dim groupId As Integer = CInt(row("Group ID"))
        If groupId < blf.CulvertGroups.FeatureCount() AndAlso groupId >= 0 Then
          structureIdx = blf.CulvertGroups.TryGetStructureIndex(groupId)
        End If
        Return ble.Invoke(structureIdx, StructureLayer.StructureType.Inline)
      End If
    End Function

    ''' <summary>
    ''' Unlike the filters above, a row with no structure is kept rather than converted.
    ''' </summary>
    Friend Function blm(row As DataRow) As Boolean
      If IsDBNull(row("Structure ID")) Then
        Return True
      Else
        Dim structureId As Integer = CInt(row("Structure ID"))
        Return ble.Invoke(structureId, StructureLayer.StructureType.Inline)
      End If
    End Function

    Friend Function bln(row As DataRow) As Boolean
      Dim structureId As Integer = CInt(row("Structure ID"))
      Return ble.Invoke(structureId, StructureLayer.StructureType.Lateral)
    End Function

    Friend Function blo(row As DataRow) As Boolean
      If IsDBNull(row("Group ID")) Then
        Return True
      Else
        Dim structureIdx As Integer = -1
        Dim groupId As Integer = CInt(row("Group ID"))
        If groupId < blf.GateGroups.FeatureCount() AndAlso groupId >= 0 Then
          structureIdx = blf.GateGroups.TryGetStructureIndex(groupId)
        End If
        Return ble.Invoke(structureIdx, StructureLayer.StructureType.Lateral)
      End If
    End Function

    Friend Function blp(row As DataRow) As Boolean
      Dim structureId As Integer = CInt(row("Structure ID"))
      Return ble.Invoke(structureId, StructureLayer.StructureType.Lateral)
    End Function

    Friend Function blq(row As DataRow) As Boolean
      If IsDBNull(row("Group ID")) Then
        Return True
      Else
        Dim structureIdx As Integer = -1
        Dim groupId As Integer = CInt(row("Group ID"))
        If groupId < blf.CulvertGroups.FeatureCount() AndAlso groupId >= 0 Then
          structureIdx = blf.CulvertGroups.TryGetStructureIndex(groupId)
        End If
        Return ble.Invoke(structureIdx, StructureLayer.StructureType.Lateral)
      End If
    End Function

    Friend Function blr(row As DataRow) As Boolean
      If IsDBNull(row("Structure ID")) Then
        Return True
      Else
        Dim structureId As Integer = CInt(row("Structure ID"))
        Return ble.Invoke(structureId, StructureLayer.StructureType.Lateral)
      End If
    End Function

    Friend Function bls(row As DataRow) As Boolean
      Dim structureId As Integer = CInt(row("Structure ID"))
      Return ble.Invoke(structureId, StructureLayer.StructureType.Connection)
    End Function

    Friend Function blt(row As DataRow) As Boolean
      If IsDBNull(row("Group ID")) Then
        Return True
      Else
        Dim structureIdx As Integer = -1
        Dim groupId As Integer = CInt(row("Group ID"))
        If groupId < blf.GateGroups.FeatureCount() AndAlso groupId >= 0 Then
          structureIdx = blf.GateGroups.TryGetStructureIndex(groupId)
        End If
        Return ble.Invoke(structureIdx, StructureLayer.StructureType.Connection)
      End If
    End Function

    Friend Function blu(row As DataRow) As Boolean
      Dim structureId As Integer = CInt(row("Structure ID"))
      Return ble.Invoke(structureId, StructureLayer.StructureType.Connection)
    End Function

    Friend Function blv(row As DataRow) As Boolean
      If IsDBNull(row("Group ID")) Then
        Return True
      Else
        Dim structureIdx As Integer = -1
        Dim groupId As Integer = CInt(row("Group ID"))
        If groupId < blf.CulvertGroups.FeatureCount() AndAlso groupId >= 0 Then
          structureIdx = blf.CulvertGroups.TryGetStructureIndex(groupId)
        End If
        Return ble.Invoke(structureIdx, StructureLayer.StructureType.Connection)
      End If
    End Function

    Friend Function blw(row As DataRow) As Boolean
      If IsDBNull(row("Structure ID")) Then
        Return True
      Else
        Dim structureId As Integer = CInt(row("Structure ID"))
        Return ble.Invoke(structureId, StructureLayer.StructureType.Connection)
      End If
    End Function

  End Class

  Friend NotInheritable Class iv

    Public blx As GeometryAssociation

    Public Sub New()
    End Sub

    Friend Function bly() As LandCoverLayer
      Return New LandCoverLayer(blx.AbsoluteFilename, LandCoverLayer.LandCoverType.LandCover)
    End Function

  End Class

  Friend NotInheritable Class iw

    ''' <summary> So we can compute a meaningful progress % when reporting out </summary>
    Public blz As GDALProgressTracker

    Public bma As Utility.Progress.ProgressReporter

    Public Sub New(other As iw)
      If other IsNot Nothing Then
        blz = other.blz
        bma = other.bma
      End If
    End Sub

    ''' <summary>
    ''' Fed one character of GDAL output at a time. Progress is reported only when the tracker
    ''' yields a percentage.
    ''' </summary>
    Friend Sub bmb(c As Char)
      Dim percent As Integer? = blz.ParseGDALStdOut(c)
      If percent.HasValue Then
        bma.ReportProgress(percent.Value)
      End If
    End Sub

  End Class

  Friend NotInheritable Class ix
    Public bmc As Boolean
    Public bmd As RASXS
    Public bme As Single()

    ''' <summary>
    ''' bme is an array, so a copy shares the same elevations with the source. A write through
    ''' either is seen by both.
    ''' </summary>
    Public Sub New(other As ix)
      If other IsNot Nothing Then
        bmc = other.bmc
        bmd = other.bmd
        bme = other.bme
      End If
    End Sub

  End Class

  Friend NotInheritable Class iy

    Public bmf As Integer, bmg As Integer

    Public bmh As Profile
    Public bmi As Profile

    Public bmj As ix

    Public bmk As Action(Of Integer, Single, Single)

    ''' <summary>
    ''' bmj and bmk are not copied and must be assigned before bml is called.
    ''' </summary>
    Public Sub New(other As iy)
      If other IsNot Nothing Then
        bmf = other.bmf
        bmg = other.bmg
        bmh = other.bmh
        bmi = other.bmi
      End If
    End Sub

    ''' <summary>
    ''' Blends the elevations of profiles bmh and bmi at station m, weighting by z. With z = 0.25,
    ''' elev1 = 10 and elev2 = 20, the result is 2.5 + 15 = 17.5.
    ''' </summary>
    Friend Sub bml(i As Integer, z As Single, m As Single)
      ' When |m| is 0.999999 or more, the point is skipped unless bmj.bmc is set.
      If bmj.bmc OrElse Math.Abs(m) < 0.999999F Then
        Dim sta1 As Single = bmj.bmd.ComputeStationWithCenterlineZeroValue(bmf, m)
        Dim sta2 As Single = bmj.bmd.ComputeStationWithCenterlineZeroValue(bmg, m)
        Dim elev1 As Single = CSng(bmh.InterpolateY(sta1))
        Dim elev2 As Single = CSng(bmi.InterpolateY(sta2))
        Dim elev As Single = elev1 * z + elev2 * (1.0F - z)
        ' -9999 marks a slot not yet written. Later writes keep the lowest elevation seen.
        If bmj.bme(i) = -9999.0F Then
          bmj.bme(i) = elev
          Return
        End If
        bmj.bme(i) = Math.Min(bmj.bme(i), elev)
      End If
    End Sub

  End Class

  Friend NotInheritable Class iz
    Public bmm As Mapping.RiverMap.Junction

    Public Sub New(other As iz)
      If other IsNot Nothing Then
        bmm = other.bmm
      End If
    End Sub

    Friend Function bmn(jj As Mapping.RiverMap.Junction) As Boolean
      Return jj.Name = bmm.Name
    End Function

  End Class

  Friend NotInheritable Class ja
    Public bmo As String
    Public bmq As String
    Public bmr As String
    Public bms As String

    Public Sub New(other As ja)
      If other IsNot Nothing Then
        bmo = other.bmo
        bmq = other.bmq
        bmr = other.bmr
        bms = other.bms
      End If
    End Sub

    Friend Function bmt(river As Mapping.RiverMap.River) As Boolean
      Return river.Name = bmo
    End Function

    Friend Function bmu(reach As Mapping.RiverMap.Reach) As Boolean
      Return reach.Name = bmq
    End Function

    Friend Function bmv(jj As Mapping.RiverMap.Junction) As Boolean
      Return jj.Name = bmr
    End Function

    ''' <summary>
    ''' bmr and bms are each compared against both junction and 2D connection names, so either kind
    ''' can match.
    ''' </summary>
    Friend Function bmw(jj As Mapping.RiverMap.D2Connection) As Boolean
      Return jj.Name = bmr
    End Function

    Friend Function bmx(jj As Mapping.RiverMap.Junction) As Boolean
      Return jj.Name = bms
    End Function

    Friend Function bmy(jj As Mapping.RiverMap.D2Connection) As Boolean
      Return jj.Name = bms
    End Function

  End Class

  Friend NotInheritable Class jb
    Public bmz As Mapping.RiverMap.Reach

    Public Sub New(other As jb)
      If other IsNot Nothing Then
        bmz = other.bmz
      End If
    End Sub

    ''' <summary>
    ''' Reaches match when they belong to rivers with the same name.
    ''' </summary>
    Friend Function bna(rr As Mapping.RiverMap.Reach) As Boolean
      Return rr.River.Name = bmz.River.Name
    End Function

    Friend Function bnb(rr As Mapping.RiverMap.Reach) As Boolean
      Return rr.River.Name = bmz.River.Name
    End Function

  End Class

  Friend NotInheritable Class jc
    Public bnc As RASXSInterpolationSurface.StreamMtoStripM
    Public bnd As RASXSInterpolationSurface.StreamMtoStripM

    Public bne As Func(Of PointM, Double)
    Public bnf As Func(Of PointM, Double)

    ''' <summary>
    ''' bne and bnf are not copied and must be set separately.
    ''' </summary>
    Public Sub New(other As jc)
      If other IsNot Nothing Then
        bnc = other.bnc
        bnd = other.bnd
      End If
    End Sub

    Friend Function bng(ptm As PointM) As Double
      Return bnc.MStrip(ptm)
    End Function

    Friend Function bnh(ptm As PointM) As Double
      Return bnd.MStrip(ptm)
    End Function

  End Class

  Friend NotInheritable Class jd
    Public bni As RasterM
    Public bnj As Dictionary(Of Integer, List(Of Terrain.PolylineSegmentStartStation))
    Public bnk() As Integer 'LandCover
    Public bnl As FinalNValueLayer
    Public bnm As Dictionary(Of Integer, List(Of ManningsNInfo))

    ''' <summary>
    ''' Copies share the same raster, dictionaries and land cover array as the source, so additions
    ''' made through one are seen by all.
    ''' </summary>
    Public Sub New(other As jd)
      If other IsNot Nothing Then
        bni = other.bni
        bnj = other.bnj
        bnk = other.bnk
        bnl = other.bnl
        bnm = other.bnm
      End If
    End Sub
  End Class

  Friend NotInheritable Class je
    Public bnn As Integer
    Public bno As jd

    ''' <summary>
    ''' bno is not copied and must be set before use.
    ''' </summary>
    Public Sub New(other As je)
      If other IsNot Nothing Then
        bnn = other.bnn
      End If
    End Sub
  End Class

  Friend NotInheritable Class jf

    Public bnp As Integer

    Public bnq As jg

    ''' <summary>
    ''' bnq is not copied and must be set before bnr is called.
    ''' </summary>
    Public Sub New(other As jf)
      If other IsNot Nothing Then
        bnp = other.bnp
      End If
    End Sub

    ''' <summary>
    ''' Cell indexes outside 0..CellMaxIndex (inclusive) are dropped silently. In-range cells get
    ''' their list on first use.
    ''' </summary>
    Friend Sub bnr(cellIdx As Integer)
      If cellIdx >= 0 AndAlso cellIdx <= bnq.bnt.bno.bni.CellMaxIndex() Then
        If Not bnq.bnt.bno.bnj.ContainsKey(cellIdx) Then
          bnq.bnt.bno.bnj(cellIdx) = New List(Of Terrain.PolylineSegmentStartStation)()
        End If
        bnq.bnt.bno.bnj(cellIdx).Add(New Terrain.PolylineSegmentStartStation(bnq.bnt.bnn, bnp, bnq.bns))
      End If
    End Sub

  End Class

  Friend NotInheritable Class jg

    Public bns As Double

    Public bnt As je

    Public Sub New(other As jg)
      If other IsNot Nothing Then
        bns = other.bns
      End If
    End Sub

  End Class

  Friend NotInheritable Class jh
    Public bnu As RasterM

    Public bnv As jd

    ''' <summary>
    ''' bnv is not copied and must be set before use.
    ''' </summary>
    Public Sub New(other As jh)
      If other IsNot Nothing Then
        bnu = other.bnu
      End If
    End Sub

  End Class

  Friend NotInheritable Class ji
    Public bnw As SegmentM
    Public bnx As Double '<| cumulative station upstream of this segment
    Public bny As Integer

    Public bnz As jh

    ''' <summary>
    ''' bnz is not copied and must be set before boa is called.
    ''' </summary>
    Public Sub New(other As ji)
      If other IsNot Nothing Then
        bnw = other.bnw
        bnx = other.bnx
        bny = other.bny
      End If
    End Sub

    ''' <summary>
    ''' Splits segment bnw over one raster cell and records the span it covers with that cell's land
    ''' cover and n value, keyed by bny. Cells for which bnu(row, col) is False are skipped.
    ''' </summary>
    Friend Sub boa(row As Integer, col As Integer)
      Dim intX As Double, intY As Double, fracThis As Double, fracOther As Double
      If bnz.bnu(row, col) Then
        Dim cellIdx As Integer = bnz.bnu.CellIndex(row, col)
        ' bnk is indexed by raster cell index, so it must hold one land cover code per cell of
        ' bnu.
        Dim landCover As Integer = bnz.bnv.bnk(cellIdx)
        Dim ll As New PointM(bnz.bnu.CellMinX(col), bnz.bnu.CellMinY(row))
        Dim ul As New PointM(bnz.bnu.CellMinX(col), bnz.bnu.CellMaxY(row))
        Dim ur As New PointM(bnz.bnu.CellMaxX(col), bnz.bnu.CellMaxY(row))
        Dim lr As New PointM(bnz.bnu.CellMaxX(col), bnz.bnu.CellMinY(row))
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
        pts.Add(bnw.A)
        pts.Add(bnw.B)
        Dim segLine As New Polyline(pts)
        Dim stations As New List(Of Double)
        For Each edge As SegmentM In cellEdges
          If bnw.Intersects(edge, intX, intY, fracThis, fracOther, 0.000001) Then
            ' Crossing stations are measured from the start of the whole line: bnx plus the
            ' fraction along this segment. With bnx = 100, a length of 20 and fracThis = 0.25, the
            ' station is 105.
            Dim sta As Double = bnx + bnw.Length * fracThis
            stations.Add(sta)
          End If
        Next
        ' If the segment crosses the cell edges, this block records the span and returns, so the
        ' whole-segment case below never runs for that cell.
        If stations.Count > 0 Then
          Dim otherSta As Double = 0
          Dim firstSta As Double = stations(0)
          ' Two crossings mean the segment passes through the cell. One crossing means one
          ' endpoint lies inside the cell, so that endpoint's station closes the span. Only the
          ' first two crossings are used.
          If stations.Count > 1 Then
            otherSta = stations(1)
          ElseIf cellPoly.Contains(bnw.A) Then
            otherSta = bnx
          Else
            otherSta = bnx + bnw.Length
          End If
          ' StartSta is always less than or equal to EndSta, whatever order the edges were crossed
          ' in.
          Dim startSta As Double = Math.Min(firstSta, otherSta)
          Dim endSta As Double = Math.Max(firstSta, otherSta)
          If startSta = 0 Then
            startSta = endSta
          End If
          Dim cellInfo As ManningsNInfo
          cellInfo.StartSta = startSta
          cellInfo.EndSta = endSta
          cellInfo.LandCover = landCover
          cellInfo.nValue = bnz.bnv.bnl.GetManningsFromTable(landCover, -1)
          cellInfo.Override = -1
          ' One list per bny is created on first use, and spans are appended in the order cells
          ' are visited.
          If Not bnz.bnv.bnm.ContainsKey(bny) Then
            bnz.bnv.bnm(bny) = New List(Of ManningsNInfo)()
          End If
          bnz.bnv.bnm(bny).Add(cellInfo)
          Return
        End If
        ' With no edge crossing, a segment lying wholly inside the cell takes its full length. A
        ' segment that misses the cell records nothing.
        If cellPoly.Contains(segLine) Then
          Dim segInfo As ManningsNInfo
          segInfo.StartSta = bnx
          segInfo.EndSta = bnx + bnw.Length
          segInfo.LandCover = landCover
          segInfo.nValue = bnz.bnv.bnl.GetManningsFromTable(landCover, -1)
          segInfo.Override = -1
          If Not bnz.bnv.bnm.ContainsKey(bny) Then
            bnz.bnv.bnm(bny) = New List(Of ManningsNInfo)()
          End If
          bnz.bnv.bnm(bny).Add(segInfo)
        End If
      End If
    End Sub

  End Class

  ''' <summary>
  ''' StartSta and EndSta are stations along the line in RAS units.
  ''' </summary>
  Public Structure ManningsNInfo
    Public StartSta As Double 'RAS Unit Stations
    Public EndSta As Double
    Public LandCover As Integer
    Public Override As Integer
    Public nValue As Single
  End Structure

End Class

Public Class RASInitialConditionsPoints
  Inherits PointFeatureLayer
  Implements IGeometryLayer
  Private ReadOnly Property IGeometryLayer_HDFGroupName As String = HDFGroupName Implements IGeometryLayer.HDFGroupName

  Public Const PointDatasetName = "Geometry/IC Points/Points"
  Public Const HDFGroupName = "Geometry/IC Points"

#Region " Constructors/Dispose "

  Public Sub New(geometry As RASGeometry)
    MyBase.New("Initial Condition Points", geometry.SourceFilename)
    Me._Geometry = geometry
  End Sub

  Protected Overrides Sub LoadDefaultAttributeColumns()
    MyBase.LoadDefaultAttributeColumns()
    ' The column names "SA/2D Area" and "Cell Index" must match the names used by the getters and
    ' setters below.
    AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
    AddManagedAttributeColumn("SA/2D Area", "SA/2D", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
    AddManagedAttributeColumn("Cell Index", "Cell Index", GetType(Integer), Nothing, DataColumnViewState.FreeRange, False)
  End Sub

#End Region

#Region " Properties and things that the rest of the system knows about this layer "

  Public Overloads Overrides Property SimpleFeatureTypeName As String = "IC Points"

  Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
    Get
      Return Me._Geometry
    End Get
  End Property
  Private _Geometry As RASGeometry

  Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
    Get
      Return True
    End Get
  End Property

  ''' <summary>
  ''' This layer is controlled and thus named by the RASGeometry layer as Initial Conditions Points
  ''' </summary>
  Public Overrides ReadOnly Property CanRename As Boolean
    Get
      Return False
    End Get
  End Property

  ''' <summary>
  ''' Both the group and the attributes dataset are optional. A file without the group leaves the
  ''' layer unchanged.
  ''' </summary>
  Public Sub HDFLoadFeatureTable(hr As H5Assist.VB.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
    If hr.ExistsAsGroup(HDFGroupName) Then
      HDF5Storage.ReadPointFeatures(Me, hr, PointDatasetName)
      Dim groupPath As String = "Geometry/IC Points/Attributes"
      If hr.ExistsAsDataset(groupPath) Then ReadManagedColumns(hr, groupPath)
    End If
  End Sub

  Public Sub HDFSaveFeatureTable(hw As H5Assist.VB.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
    ' An empty layer removes its group, so points deleted in the editor do not come back on
    ' reload.
    If FeatureCount() = 0 Then
      hw.Delete(HDFGroupName)
      Return
    End If
    ' The group is created before the point dataset is written inside it.
    hw.CreateGroup(HDFGroupName)
    HDF5Storage.WritePointFeatures(Me, hw, PointDatasetName)
    ' This path must match the one read back in HDFLoadFeatureTable.
    WriteManagedColumns(hw, "Geometry/IC Points/Attributes")
  End Sub

#End Region

#Region " IC Computation "

  Public Function EnsureInitialConditions() As Boolean
    If NeedToRecompute() Then
      Return ComputeInitialConditions()
    Else
      Return True
    End If
  End Function

  ''' <param name="fid">The Global Feature Index</param>
  Public Function ReadICP(fid As Integer, Optional outputBlock As String = "Base Output") As List(Of TimeSeriesVariable)
    ' Returns Nothing when the geometry has no results.
    Dim results As RASResults = Me.Geometry.Results
    If results Is Nothing Then Return Nothing
    Dim variables As New List(Of TimeSeriesVariable)
    ' The output block name replaces "Base Output" in the path. For example, "DSS Profile Output"
    ' reads from that block instead.
    Dim path As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Reference Points/Water Surface".Replace("Base Output", outputBlock)
    ' Stays empty when the dataset or its Units attribute is missing.
    Dim units As String = ""
    ' Units should probably be stored by the computer data structure itself.
    Using hr As New H5Assist.VB.H5Reader(Geometry.Results.SourceFilename)
      If hr.ExistsAsDataset(path) AndAlso hr.ExistsAsAttribute(path, "Units") Then
        hr.ReadAttributeScalar(Of String)(path, "Units", units)
      End If
    End Using

    Dim wse() As Single = Nothing
    'Use low-level in case the datasets have not been generated yet.
    results.ReadUnsteadyTimeSeries(path, fid, wse, True)
    variables.Add(New TimeSeriesVariable("Stage", units, wse))


    Return variables
  End Function

  Public Function ReadICP_DSSHydrograph(fid As Integer) As List(Of TimeSeriesVariable)
    Return ReadICP(fid, "DSS Hydrograph Output")
  End Function

  Public Function ReadICP_DSSProfile(fid As Integer) As List(Of TimeSeriesVariable)
    Return ReadICP(fid, "DSS Profile Output")
  End Function

  Private Function NeedToRecompute() As Boolean
    With Geometry
      ' Result files never recompute. Otherwise there must be at least one 2D flow area or storage
      ' area, and at least one point.
      If .IsResultFile Then Return False
      If .D2FlowArea.FeatureCount() = 0 Then
        If .StorageArea.FeatureCount() = 0 Then Return False
      End If
      Return (FeatureCount() > 0)
    End With
  End Function

  ''' <summary>
  ''' The replot runs after the wait cursor has been released.
  ''' </summary>
  Private Sub ComputeInitialConditions(sender As Object, e As EventArgs)
    Using wc As New WaitCursor(SharedData.RasMapper)
      ComputeInitialConditions()
    End Using
    SharedData.RASMapperReplot(Nothing)
  End Sub

  Public Function ComputeInitialConditions() As Boolean
    Try
      Console.WriteLine("LAYER=" & Name)
      Return True
    Catch ex As Exception
      SharedData.ReportMessage("Error computing BC Lines connectivity", False, False)
      Return False
    End Try
  End Function

#End Region

  Public Function GetSAD2Name(fID As Integer) As String
    ' Returns an empty string when no area is set.
    Return FeatureTable().GetString(fID, "SA/2D Area", "")
  End Function

  Public Sub SetSA2DName(fid As Integer, name As String)
    FeatureRow(fid)("SA/2D Area") = name
  End Sub

  Public Function GetCellIndex(fID As Integer) As Integer
    ' Returns 0 when no cell index is stored, which cannot be told apart from cell 0.
    Return FeatureTable().GetInteger(fID, "Cell Index", 0)
  End Function

  Public Sub SetCellIndex(fid As Integer, cellIdx As Integer)
    FeatureRow(fid)("Cell Index") = cellIdx
  End Sub

  Public Overrides Sub StopEditing(save As Boolean)
    MyBase.StopEditing(save)
  End Sub

End Class
