' Defines two map layers held by a RASGeometry: a polyline layer of pumps and a point layer of
' pump stations. Each layer reads and writes its features and managed attribute columns under
' fixed HDF paths. A pump reaches its station only through its pump group: the Pump Group ID
' column indexes the geometry's pump group layer, which maps that index to a station index.
' EnsureConnectivity on the pump layer asks the station layer to find the 2D mesh cells under each
' pump's upstream and downstream segments, stores them on the pumps, and then writes the inlet and
' outlet cell tables. When stations change, the station layer passes old-to-new index pairs to the
' pump group layer so group associations follow.
Imports System.Data
Imports H5Assist.VB
Imports Geospatial.GDALAssist
Imports Utility.Extensions
Imports Utility.Progress
Imports RasMapperLib.Structures

''' <summary>
''' Each feature is one pump centerline. Its group is held only in the Pump Group ID column, so its
''' structure is found by going through the pump group layer.
''' </summary>
Public Class PumpLayer : Inherits PolylineFeatureLayer : Implements IGeometryLayer, Structures.IOpeningLayer
  ''' <summary>
  ''' Loading requires this group to exist, and saving deletes it when the layer is empty. The
  ''' Centerline, Attributes, Inlet Cells and Outlet Cells paths used below all sit inside it.
  ''' </summary>
  Public Const HDFGroupName As String = "Geometry/Pump Stations/Pump Groups/Pumps"
  Public Const sPumps As String = "Pumps"

  Public Overrides Property SimpleFeatureTypeName As String = "Pump"

  Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
  Public Class Cols
    Public Const PumpGroupID As String = "Pump Group ID"
    Public Const PumpName As String = "Name"
    Public Const WSOn As String = "WS On"
    Public Const WSOff As String = "WS Off"
    Public Const PointCount As String = "Point Count"
    Public Const EntryCells As String = "Entry Cells"
    Public Const ExitCells As String = "Exit Cells"
    Public Const IsDefaultCenterline As String = "Default Centerline"
  End Class
  Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True
  Public Overrides ReadOnly Property RefreshOnNodeSelection As Boolean = True
  Public Overrides ReadOnly Property CanRename As Boolean
    Get
      Return False
    End Get
  End Property
  Public Overrides ReadOnly Property DefaultLayerName As String
    Get
      Return (sPumps)
    End Get
  End Property

  Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
    Get
      Return HDFGroupName
    End Get
  End Property

  ''' <summary>
  ''' The layer name is fixed to Pumps and the file comes from the geometry, so a null geometry
  ''' fails here with a NullReferenceException.
  ''' </summary>
  Sub New(geometry As RASGeometry)
    MyBase.New(sPumps, geometry.SourceFilename)
    Me.Geometry = geometry
  End Sub

  Protected Overrides Sub LoadDefaultAttributeColumns()
    MyBase.LoadDefaultAttributeColumns()

    Const grayedOutCol = DataColumnViewState.GrayedOut

    AddManagedAttributeColumn(Cols.PumpGroupID, Cols.PumpGroupID, GetType(Integer), Nothing, grayedOutCol)
    AddManagedAttributeColumn(Cols.PumpName, Cols.PumpName, GetType(String), Nothing, grayedOutCol)
    AddManagedAttributeColumn(Cols.WSOn, Cols.WSOn, GetType(Single), Nothing, grayedOutCol)
    AddManagedAttributeColumn(Cols.WSOff, Cols.WSOff, GetType(Single), Nothing, grayedOutCol)
    ' The common structure polyline columns go between the pump fields and the hidden
    ' default-centerline flag.
    Me.InitializeCommonStructurePolylineColumns()
    AddManagedAttributeColumn(Cols.IsDefaultCenterline, Cols.IsDefaultCenterline, GetType(Boolean), Nothing, DataColumnViewState.Invisible)
    ' This value is produced per feature by the lambda, not read from the row. The pump's group
    ' index is mapped to a station index by the pump group layer, so an orphaned pump yields
    ' whatever that layer returns for -1.
    AddManagedWriteOnlyAttributeColumn(Of Integer)("Pump Station ID", Function(fid) Geometry.PumpGroups.TryGetStructureIndex(TryGetGroupIndex(fid)))
  End Sub

  ''' <summary>
  ''' Nothing is loaded, not even centerlines, unless both the group and its Attributes dataset
  ''' exist. Centerlines are read first to create the features, then the managed columns.
  ''' </summary>
  Public Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
    If hr.ExistsAsGroup(HDFGroupName) Then
      Dim attributeDataset = "Geometry/Pump Stations/Pump Groups/Pumps/Attributes"
      If hr.ExistsAsDataset(attributeDataset) Then
        HDF5Storage.ReadPolyFeatures(Me, hr, "Geometry/Pump Stations/Pump Groups/Pumps/Centerline")
        ReadManagedColumns(hr, attributeDataset)
      End If
    End If
  End Sub

  ''' <summary>
  ''' With zero features the whole pumps group is removed and nothing else is written. Otherwise the
  ''' group is created before the centerline and attribute datasets are written into it.
  ''' </summary>
  Public Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
    If Me.FeatureCount = 0 Then
      hw.Delete(HDFGroupName)
      Return
    End If

    hw.CreateGroup(HDFGroupName)
    HDF5Storage.WritePolylineFeatures(Me, hw, "Geometry/Pump Stations/Pump Groups/Pumps/Centerline")

    WriteManagedColumns(hw, "Geometry/Pump Stations/Pump Groups/Pumps/Attributes")
  End Sub

  ''' <summary>
  ''' The static and default plot option lists each get an extra Plot Width entry on top of the base
  ''' options.
  ''' </summary>
  Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
    Dim ret = MyBase.GetStaticPlotOptions()
    ret.Add(New PlotOption("Plot Width", "", False))
    Return ret
  End Function

  Public Overrides Function GetDefaultPlotOptions() As List(Of PlotOption)
    Dim ret = MyBase.GetDefaultPlotOptions
    ret.Add(New PlotOption("Plot Width", "", False))
    Return ret
  End Function

  ''' <summary>
  ''' Opens the layer's own source file for writing and disposes the writer when the inner overload
  ''' returns. A null reporter becomes ProgressReporter.None.
  ''' </summary>
  Public Function EnsureConnectivity(Optional prog As ProgressReporter = Nothing) As Boolean
    If prog Is Nothing Then prog = ProgressReporter.None
    Using hw As New H5Writer(Me.SourceFilename)
      Return EnsureConnectivity(hw, prog)
    End Using
  End Function

  ''' <summary>
  ''' Returns False without writing either cell table when the connectivity computation reports any
  ''' error. Cell lists already assigned to pumps during that computation stay assigned.
  ''' </summary>
  Public Function EnsureConnectivity(hw As H5Writer, Optional prog As ProgressReporter = Nothing) As Boolean
    If prog Is Nothing Then prog = ProgressReporter.None

    ' Feature table reloads are held off while cell lists are set on pump rows and written. The
    ' suppressor is disposed on every exit, including the early Return False.
    Using New FeatureTableReloadSuppressor(Me)
      'compute and set connectivity
      If Not Geometry.PumpStations.ComputeSetConnectivity(Me, prog) Then Return False

      ' Inlet cells come from each pump's upstream cell list and outlet cells from its downstream
      ' list. The three names passed label the station, group and pump identifiers in each table.
      Me.WriteCellsConnectivity(hw, "Geometry/Pump Stations/Pump Groups/Pumps/Inlet Cells", "Pump Station ID", "Pump Group ID", "Pump ID",
                             Function(fID) Me.GetUSCellList(fID))
      Me.WriteCellsConnectivity(hw, "Geometry/Pump Stations/Pump Groups/Pumps/Outlet Cells", "Pump Station ID", "Pump Group ID", "Pump ID",
                             Function(fID) Me.GetDSCellList(fID))
    End Using

    Return True
  End Function

  ''' <summary>
  ''' Pumps cannot be created through this interface; every call throws.
  ''' </summary>
  Public Function AddNewElement(parentGroupIndex As Integer, Optional elementName As String = "") As Integer Implements Structures.IStructurePolylineLayer.AddNewElement
    Throw New NotSupportedException()
  End Function

  ''' <summary>
  ''' Editable features are always processed. Any other pump is processed only when its centerline
  ''' is not flagged as default.
  ''' </summary>
  Public Function ShouldProcessGeospatialHwTwConnectivity(fID As Integer) As Boolean Implements Structures.IStructurePolylineLayer.ShouldProcessGeospatialHwTwConnectivity
    Return TypeOf Me.Feature(fID) Is PolylineEditable OrElse Not Me.GetIsDefaultCenterline(fID)
  End Function

  ''' <summary>
  ''' Two-step lookup: the group index comes from the row, then the structure index comes from the
  ''' group layer. The result is -1 when the pump has no group or its group index is at or past the
  ''' group layer's filtered count. For example, group 5 with 5 filtered groups gives -1.
  ''' </summary>
  Public Function TryGetStructureIndex(fid As Integer) As Integer Implements Structures.IStructureElementLayer.TryGetStructureIndex
    Dim groupFid = Me.TryGetGroupIndex(fid)
    If groupFid = -1 OrElse groupFid >= DirectCast(Me.GetAssociatedGroupLayer(), FeatureLayer).FilteredFeatureCount Then Return -1
    Return Me.GetAssociatedGroupLayer.TryGetStructureIndex(groupFid)
  End Function

  Public Function TryGetGroupIndex(fid As Integer) As Integer Implements Structures.IOpeningLayer.TryGetGroupIndex
    ' A missing group ID reads as -1, the orphan marker tested by TryGetStructureIndex and
    ' UpdateAssociations.
    Return Me.FeatureTable.GetInteger(fid, Cols.PumpGroupID, -1)
  End Function

  Public Sub SetGroup(fid As Integer, groupFid As Integer) Implements Structures.IOpeningLayer.SetGroup
    Dim row = Me.FeatureRow(fid)
    row(Cols.PumpGroupID) = groupFid
  End Sub

  Public Function GetAssociatedGroupLayer() As Structures.IGroupLayer Implements Structures.IOpeningLayer.GetAssociatedGroupLayer
    Return Me.Geometry.PumpGroups
  End Function

  ''' <summary>
  ''' Repoints every pump whose group is fromGroupFID to toGroupFID by scanning all features. A from
  ''' index of -1 is ignored, so orphaned pumps are never reassigned. A to index of -1 makes the
  ''' matching pumps orphans, because TryGetGroupIndex then returns -1.
  ''' </summary>
  Public Sub UpdateAssociations(fromGroupFID As Integer, toGroupFID As Integer) Implements Structures.IOpeningLayer.UpdateAssociations
    If fromGroupFID = -1 Then Return
    'update the association on features associated with fid
    For fid = 0 To Me.FeatureCount - 1
      If TryGetGroupIndex(fid) = fromGroupFID Then
        SetGroup(fid, toGroupFID)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Width is not stored per pump; it is taken from the pump's group.
  ''' </summary>
  Private Function GetWidth(fID As Integer) As Single Implements Structures.IStructurePolylineLayer.GetWidth
    Return Me.GetWidthFromGroup(fID)
  End Function

  Public Function GetAssociatedStructureLayer() As IStructureLayer Implements Structures.IStructureElementLayer.GetAssociatedStructureLayer
    Return Me.Geometry.PumpStations
  End Function

  ''' <summary>
  ''' The display name is the Name column, and a missing value gives an empty string.
  ''' </summary>
  Public Overrides Function GetFeatureName(fid As Integer) As String
    Return Me.GetPumpName(fid)
  End Function
  Public Function GetPumpName(fid As Integer) As String
    Return Me.FeatureTable.GetString(fid, "Name", "")
  End Function
  Public Sub SetPumpName(fID As Integer, name As String)
    Dim row = Me.FeatureRow(fID)
    row("Name") = name
  End Sub

  Public Overrides Sub SetFeatureName(fid As Integer, newName As String)
    Me.SetPumpName(fid, newName)
  End Sub

  ''' <summary>
  ''' Unlike TryGetGroupIndex, which defaults to -1, this returns 0 when the value is missing.
  ''' </summary>
  Public Function GetPumpGroupID(fid As Integer) As Integer
    Return Me.FeatureTable.GetInteger(fid, Cols.PumpGroupID, 0)
  End Function

  Public Function GetIsDefaultCenterline(fid As Integer) As Boolean
    Return Me.FeatureTable.GetBoolean(fid, Cols.IsDefaultCenterline)
  End Function

  Public Sub SetIsDefaultCenterline(fid As Integer, value As Boolean)
    Dim row = Me.FeatureRow(fid)
    row(Cols.IsDefaultCenterline) = value
  End Sub
End Class

''' <summary>
''' Point layer of pump stations. Each station stores the names of the rivers, reaches and 2D areas
''' it connects, and it computes cell connectivity for the pump layer.
''' </summary>
Public Class PumpStationLayer : Inherits PointFeatureLayer : Implements IGeometryLayer, IStructureLayer

  Public Const HDFGroupName As String = "Geometry/Pump Stations"
  Public Const HDFFeatureDatasetName As String = "Geometry/Pump Stations/Points"
  Public Const sPumpStations As String = "Pump Stations"

  Public Overrides Property SimpleFeatureTypeName As String = "Pump Station"
  Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry

  Sub New(geometry As RASGeometry)
    MyBase.New("Pump Stations", geometry.SourceFilename)
    ' Names must be unique, because structure identifiers and results group paths are both built
    ' from the station name.
    Me.FeaturesRequireUniqueNames = True
    Me.Geometry = geometry
  End Sub

  Public Overrides Property FeaturesRequireUniqueNames As Boolean

  Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True

  Public Class Cols
    Public Const FromRiver As String = "Inlet River"
    Public Const FromReach As String = "Inlet Reach"
    Public Const FromRS As String = "Inlet RS"
    Public Const FromRSDist As String = "Inlet RS Dist."
    Public Const FromSA2D As String = "Inlet SA/2D"

    Public Const ToRiver As String = "Outlet River"
    Public Const ToReach As String = "Outlet Reach"
    Public Const ToRS As String = "Outlet RS"
    Public Const ToRSDist As String = "Outlet RS Dist."
    Public Const ToSA2D As String = "Outlet SA/2D"

    Public Const RefRiver As String = "Ref. River"
    Public Const RefReach As String = "Ref. Reach"
    Public Const RefRS As String = "Ref. RS"
    Public Const RefRSDist As String = "Ref. RS Dist."
    Public Const RefSA2D As String = "Ref. SA/2D"
    Public Const RefPoint As String = "Ref. Point"

    Public Const HighestPumpLineEl As String = "Highest Pump Line Elevation"
  End Class

  Public Overrides ReadOnly Property DefaultLayerName As String
    Get
      Return (sPumpStations)
    End Get
  End Property

  Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
    Get
      Return HDFGroupName
    End Get
  End Property

  Protected Overrides Sub LoadDefaultAttributeColumns()
    MyBase.LoadDefaultAttributeColumns()

    ' Name is the only freely editable column. All connection columns below share one collapsible
    ' group and are shown grayed out.
    AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange)

    Dim connGroup = New DataColumnGroup("Connection Info", True)
    Dim colview = DataColumnViewState.GrayedOut

    AddManagedAttributeColumn(Cols.FromRiver, Cols.FromRiver, GetType(String), connGroup, colview)
    AddManagedAttributeColumn(Cols.FromReach, Cols.FromReach, GetType(String), connGroup, colview)
    AddManagedAttributeColumn(Cols.FromRS, Cols.FromRS, GetType(String), connGroup, colview)
    AddManagedAttributeColumn(Cols.FromRSDist, "Inlet RS Distance", GetType(Single), connGroup, colview)
    AddManagedAttributeColumn(Cols.FromSA2D, Cols.FromSA2D, GetType(String), connGroup, colview)
    AddManagedAttributeColumn(Cols.ToRiver, Cols.ToRiver, GetType(String), connGroup, colview)
    AddManagedAttributeColumn(Cols.ToReach, Cols.ToReach, GetType(String), connGroup, colview)
    AddManagedAttributeColumn(Cols.ToRS, Cols.ToRS, GetType(String), connGroup, colview)
    AddManagedAttributeColumn(Cols.ToRSDist, "Outlet RS Distance", GetType(Single), connGroup, colview)
    AddManagedAttributeColumn(Cols.ToSA2D, Cols.ToSA2D, GetType(String), connGroup, colview)
    AddManagedAttributeColumn(Cols.RefRiver, "Reference River", GetType(String), connGroup, colview)
    AddManagedAttributeColumn(Cols.RefReach, "Reference Reach", GetType(String), connGroup, colview)
    AddManagedAttributeColumn(Cols.RefRS, "Reference RS", GetType(String), connGroup, colview)
    AddManagedAttributeColumn(Cols.RefRSDist, "Reference RS Distance", GetType(Single), connGroup, colview)
    AddManagedAttributeColumn(Cols.RefSA2D, "Reference SA/2D", GetType(String), connGroup, colview)
    AddManagedAttributeColumn(Cols.RefPoint, "Reference Point", GetType(String), connGroup, colview)
    AddManagedAttributeColumn(Cols.HighestPumpLineEl, Cols.HighestPumpLineEl, GetType(Single), connGroup, colview)
  End Sub

  ''' <summary>
  ''' Unlike the pump layer, point geometry loads whenever the group exists. Attributes load only if
  ''' the Attributes dataset is also present.
  ''' </summary>
  Protected Sub HDFLoadFeatureTable(hr As H5Reader)
    If hr.ExistsAsGroup(HDFGroupName) Then
      HDF5Storage.ReadPointFeatures(Me, hr, HDFFeatureDatasetName)
      Dim attributeDataset = "Geometry/Pump Stations/Attributes"
      If hr.ExistsAsDataset(attributeDataset) Then
        ReadManagedColumns(hr, attributeDataset)
      End If
    End If
  End Sub

  Private Sub IGeometryLayer_HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
    Me.HDFLoadFeatureTable(hr)
  End Sub

  ''' <summary>
  ''' An empty station layer deletes all of Geometry/Pump Stations, and by path that includes the
  ''' Pump Groups/Pumps subtree the pump layer writes.
  ''' </summary>
  Protected Sub HDFSaveFeatureTable(hw As H5Writer)
    If Me.FeatureCount = 0 Then
      hw.Delete(HDFGroupName)
      Return
    End If

    hw.CreateGroup(HDFGroupName)

    HDF5Storage.WritePointFeatures(Me, hw, HDFFeatureDatasetName)

    WriteManagedColumns(hw, "Geometry/Pump Stations/Attributes")
  End Sub

  Private Sub IGeometryLayer_HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
    Me.HDFSaveFeatureTable(hw)
  End Sub

  ''' <summary>
  ''' After base handling, each old-to-new station index pair from this change goes to the pump
  ''' group layer, so groups stay attached to renumbered stations.
  ''' </summary>
  Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
    MyBase.OnFeatureChanged(args)
    For Each oldNewTup In args.GetOldNewIndexMap(Me.FeatureCount)
      Geometry.PumpGroups.UpdateAssociations(oldNewTup.Item1, oldNewTup.Item2)
    Next
  End Sub

  ''' <summary>
  ''' Builds the station's base-output variable path and swaps its Base Output segment for DSS
  ''' Hydrograph Output, then reads that time series. Returns Nothing when the geometry has no
  ''' results.
  ''' </summary>
  Function ReadPS_DSSHydrograph(fID As Integer) As List(Of TimeSeriesVariable)
    If Geometry.Results Is Nothing Then Return Nothing

    Dim vars As New List(Of TimeSeriesVariable)
    Dim baseStrVariable = Names.ResultsDatasets.Unsteady.TimeSeriesOutput.PumpStations.StructureVariables(GetFeatureName(fID))
    Const sBaseOutput = "Base Output"
    Const sDSSHydrographOutput = "DSS Hydrograph Output"
    Dim strVariable As String = baseStrVariable.Replace(sBaseOutput, sDSSHydrographOutput)
    Return ReadVariableUnitDataset(Geometry.Results.SourceFilename, strVariable)

  End Function

  ''' <summary>
  ''' Same as ReadPS_DSSHydrograph, but it swaps in DSS Profile Output, so it reads the profile
  ''' series from the same results file.
  ''' </summary>
  Function ReadPS_DSSProfile(fID As Integer) As List(Of TimeSeriesVariable)
    If Geometry.Results Is Nothing Then Return Nothing

    Dim vars As New List(Of TimeSeriesVariable)
    Dim baseStrVariable = Names.ResultsDatasets.Unsteady.TimeSeriesOutput.PumpStations.StructureVariables(GetFeatureName(fID))
    Const sBaseOutput = "Base Output"
    Const sDSSProfileOutput = "DSS Profile Output"
    Dim strVariable As String = baseStrVariable.Replace(sBaseOutput, sDSSProfileOutput)

    Return ReadVariableUnitDataset(Geometry.Results.SourceFilename, strVariable)

  End Function


  ''' <summary>
  ''' Reads the Highest Elev Pump Line attribute from the station's DSS hydrograph results group. It
  ''' returns 0 when the geometry has no results and NaN when the group or attribute is absent from
  ''' the results file.
  ''' </summary>
  Function ReadPSHighElev_DSSHydrograph(fID As Integer) As Single
    Dim val As Single = Single.NaN
    If Geometry.Results Is Nothing Then Return 0.0F

    Const sBaseOutput = "Base Output"
    Const sDSSHydrographOutput = "DSS Hydrograph Output"
    Dim groupName As String = Names.ResultsDatasets.Unsteady.TimeSeriesOutput.PumpStations.GroupName(GetFeatureName(fID))
    Dim lookupName As String = groupName.Replace(sBaseOutput, sDSSHydrographOutput)
    Using hr As New H5Reader(Geometry.Results.SourceFilename)
      If hr.ExistsAsGroup(lookupName) AndAlso hr.ExistsAsAttribute(lookupName, "Highest Elev Pump Line") Then
        hr.ReadAttributeScalar(lookupName, "Highest Elev Pump Line", val)
      End If
    End Using

    Return val
  End Function


  ''' <summary>
  ''' Profile counterpart of ReadPSHighElev_DSSHydrograph, with the same 0 and NaN returns.
  ''' </summary>
  Function ReadPSHighElev_DSSProfile(fID As Integer) As Single
    Dim val As Single = Single.NaN
    If Geometry.Results Is Nothing Then Return 0.0F

    Const sBaseOutput = "Base Output"
    Const sDSSProfileOutput = "DSS Profile Output"
    Dim groupName As String = Names.ResultsDatasets.Unsteady.TimeSeriesOutput.PumpStations.GroupName(GetFeatureName(fID))
    Dim lookupName As String = groupName.Replace(sBaseOutput, sDSSProfileOutput)
    Using hr As New H5Reader(Geometry.Results.SourceFilename)
      If hr.ExistsAsGroup(lookupName) AndAlso hr.ExistsAsAttribute(lookupName, "Highest Elev Pump Line") Then
        hr.ReadAttributeScalar(lookupName, "Highest Elev Pump Line", val)
      End If
    End Using

    Return val
  End Function


  ''' <summary>
  ''' The identifier is built from the station name, so renaming a station changes which structure
  ''' it refers to.
  ''' </summary>
  Function GetStructureIdentifier(fID As Integer) As StructureIdentifier Implements IStructureLayer.GetStructureIdentifier
    Return StructureIdentifier.FromPumpStationName(Me.GetFeatureName(fID))
  End Function

  ''' <summary>
  ''' For each pump that resolves to a station, finds the cells of the station's inlet and outlet
  ''' meshes under the pump's upstream and downstream segments, and stores them on the pump. Errors
  ''' are reported and the loop carries on, so every pump is checked and the result is False if any
  ''' check failed.
  ''' </summary>
  Public Function ComputeSetConnectivity(pumps As PumpLayer, Optional prog As ProgressReporter = Nothing) As Boolean
    If prog Is Nothing Then prog = ProgressReporter.None
    Dim err = False
    For fid = 0 To pumps.FeatureCount - 1
      Dim stfid = pumps.TryGetStructureIndex(fid)
      ' Pumps without a resolvable group or station are skipped before the cell lists are set, so
      ' they keep whatever lists they held before.
      If stfid = -1 Then Continue For 'orphaned opening

      Dim inletMesh = Me.GetInletMesh(stfid)
      Dim outletMesh = Me.GetOutletMesh(stfid)
      ' Stays Nothing when the station has no inlet mesh or the segment is null, and Nothing is
      ' then stored as the upstream list.
      Dim inCellRanges As List(Of MeshFV2D.ProfileCellRange) = Nothing
      If inletMesh IsNot Nothing Then
        Dim inSeg = pumps.GetUSSegment(fid)
        If inSeg.IsNull Then
          prog.ReportError("Error generating upstream segment for pump " & pumps.GetFeatureName(fid).InDoubleQuotes & ". Invalid polyline or width.")
          err = True
        Else
          inCellRanges = inletMesh.CellsUnderSegment(inSeg)
          ' Coverage check: the station lengths of all returned cell ranges must sum to the
          ' segment length within 0.001. For example, a 50.0 segment covered by ranges 0–20 and
          ' 20–49.5 sums to 49.5 and is reported as not fully inside the area.
          If Math.Abs(inCellRanges.Sum(Function(a) (a.StationEnd - a.StationStart)) - inSeg.Length) > 0.001 Then
            prog.ReportError(pumps.GetFeatureName(fid) & " on structure " & Me.GetFeatureName(stfid) & " does not entirely intersect the upstream area " & Me.GetInletSA2DName(stfid))
            err = True
          End If
        End If
      End If

      Dim ExitCellRanges As List(Of MeshFV2D.ProfileCellRange) = Nothing
      If outletMesh IsNot Nothing Then
        Dim outSeg = pumps.GetDSSegment(fid)
        If outSeg.IsNull Then
          prog.ReportError("Error generating downstream segment for pump " & pumps.GetFeatureName(fid).InDoubleQuotes & ". Invalid polyline or width.")
          err = True
        Else
          ExitCellRanges = outletMesh.CellsUnderSegment(outSeg)
          If Math.Abs(ExitCellRanges.Sum(Function(a) (a.StationEnd - a.StationStart)) - outSeg.Length) > 0.001 Then
            prog.ReportError(pumps.GetFeatureName(fid) & " on structure " & Me.GetFeatureName(stfid) & " does not entirely intersect the downstream area " & Me.GetOutletSA2DName(stfid))
            err = True
          End If
        End If
      End If

      ' Both lists are set even when this pump failed a check, so a partially covering list is
      ' still stored.
      pumps.SetUSCellList(fid, inCellRanges)
      pumps.SetDSCellList(fid, ExitCellRanges)
    Next
    Return Not err
  End Function

  ''' <summary>
  ''' Resolves the inlet SA/2D name to that 2D area's mesh. It returns Nothing when the name is
  ''' empty, the geometry or its 2D flow area layer is absent, or no area has that name.
  ''' </summary>
  Public Function GetInletMesh(fid As Integer) As MeshFV2D
    Dim sa2dName = Me.GetInletSA2DName(fid)
    If String.IsNullOrEmpty(sa2dName) Then Return Nothing
    Dim flowArea2Ds = Me.Geometry?.D2FlowArea
    If flowArea2Ds Is Nothing Then Return Nothing
    Dim perimFid = flowArea2Ds.GetFeatureByName(sa2dName)
    If perimFid < 0 Then Return Nothing
    Return flowArea2Ds.Mesh(perimFid)
  End Function
  ''' <summary>
  ''' Outlet counterpart of GetInletMesh, driven by the Outlet SA/2D column.
  ''' </summary>
  Public Function GetOutletMesh(fid As Integer) As MeshFV2D
    Dim sa2dName = Me.GetOutletSA2DName(fid)
    If String.IsNullOrEmpty(sa2dName) Then Return Nothing
    Dim flowArea2Ds = Me.Geometry?.D2FlowArea
    If flowArea2Ds Is Nothing Then Return Nothing
    Dim perimFid = flowArea2Ds.GetFeatureByName(sa2dName)
    If perimFid < 0 Then Return Nothing
    Return flowArea2Ds.Mesh(perimFid)
  End Function

  ''' <summary>
  ''' The connection accessors read and write station columns directly. Getters return an empty
  ''' string when a value is missing, which GetInletMesh and GetOutletMesh treat as no connected
  ''' area.
  ''' </summary>
  Function GetInletRiverName(fid As Integer) As String
    Return FeatureTable.GetString(fid, Cols.FromRiver, "")
  End Function
  Sub SetInletRiverName(fID As Integer, rivName As String)
    Dim fRow = FeatureRow(fID)
    fRow(Cols.FromRiver) = rivName
  End Sub

  Function GetOutletRiverName(fid As Integer) As String
    Return FeatureTable.GetString(fid, Cols.ToRiver, "")
  End Function
  Sub SetOutletRiverName(fID As Integer, rivName As String)
    Dim fRow = FeatureRow(fID)
    fRow(Cols.ToRiver) = rivName
  End Sub

  Function GetInletReachName(fid As Integer) As String
    Return FeatureTable.GetString(fid, Cols.FromReach, "")
  End Function
  Sub SetInletReachName(fID As Integer, rchName As String)
    Dim fRow = FeatureRow(fID)
    fRow(Cols.FromReach) = rchName
  End Sub

  Function GetOutletReachName(fid As Integer) As String
    Return FeatureTable.GetString(fid, Cols.ToReach, "")
  End Function
  Sub SetOutletReachName(fID As Integer, rchName As String)
    Dim fRow = FeatureRow(fID)
    fRow(Cols.ToReach) = rchName
  End Sub

  Function GetInletRS(fid As Integer) As String
    Return FeatureTable.GetString(fid, Cols.FromRS, "")
  End Function
  Sub SetInletRS(fID As Integer, rsName As String)
    Dim fRow = FeatureRow(fID)
    fRow(Cols.FromRS) = rsName
  End Sub

  Function GetOutletRS(fid As Integer) As String
    Return FeatureTable.GetString(fid, Cols.ToRS, "")
  End Function
  Sub SetOutletRS(fID As Integer, rsName As String)
    Dim fRow = FeatureRow(fID)
    fRow(Cols.ToRS) = rsName
  End Sub

  Function GetInletSA2DName(fid As Integer) As String
    Return FeatureTable.GetString(fid, Cols.FromSA2D, "")
  End Function
  Sub SetInletSA2DName(fID As Integer, sa2DName As String)
    Dim fRow = FeatureRow(fID)
    fRow(Cols.FromSA2D) = sa2DName
  End Sub

  Function GetOutletSA2DName(fid As Integer) As String
    Return FeatureTable.GetString(fid, Cols.ToSA2D, "")
  End Function
  Sub SetOutletSA2DName(fID As Integer, sa2DName As String)
    Dim fRow = FeatureRow(fID)
    fRow(Cols.ToSA2D) = sa2DName
  End Sub

End Class
