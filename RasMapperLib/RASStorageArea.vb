' Manages the storage-area polygons of a RAS geometry as a feature layer. Each feature has managed
' attribute columns for its name, mode, area, minimum elevation and a volume-elevation info
' object. The layer loads and saves these under one HDF group, and it can stream polygons and
' names through a binary reader and writer. Before a compute it clears old subgroups, writes the
' infiltration and percent-impervious association tables, then writes the polygon areas. New
' features get a unique name and a volume-elevation curve that follows the terrain. Stage and
' net-inflow time series are read from the results file by feature index.
Imports Geospatial.GDALAssist
Imports Utility.Progress
Imports Utility.Extensions
Imports Utility.Systems
Imports Utility.Units
Imports RasMapperLib.Extensions
Imports RasMapperLib.Extensions.DirEx
Imports RasMapperLib.RasTerrains

Public Class RASStorageArea
    Inherits PolygonFeatureLayer
    Implements IGeometryLayer
    ''' <summary>
    ''' Exposes the shared group constant through the interface, so callers holding only
    ''' IGeometryLayer use the same path as load and save.
    ''' </summary>
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String = HDFGroupName Implements IGeometryLayer.HDFGroupName

#Region "Overrides"
    ''' <summary>
    ''' Root group for this layer. "/Polygon", "/Attributes", "/Volume Elevation" and "/Names" are
    ''' appended to it, and CompleteForComputations writes "Polygon Area" under the same literal
    ''' path.
    ''' </summary>
    Public Const HDFGroupName As String = "Geometry/Storage Areas"
    Public Const sAverageArea As String = "Average Area"
    Public Const sVolumeElevation As String = "Volume Elevation"
    Public Const sMode As String = "Mode"
    Public Const sMinElev As String = "Minimum Elevation"
    Public Const sVolElevCount As String = "Elev Vol Count"
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry

    ''' <summary>
    ''' The layer's file is the geometry's source file, so every H5Reader and H5Writer opened in
    ''' this class works on that file.
    ''' </summary>
    Sub New(ByVal geometry As RASGeometry)
        MyBase.New("Storage Areas", geometry.SourceFilename)
        SimpleFeatureTypeName = "Storage Area"
        FeaturesRequireUniqueNames = True
        _Geometry = geometry
    End Sub

    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True
    Public Overrides Property SimpleFeatureTypeName As String
    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Storage Areas"
        End Get
    End Property

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        Dim dcg = New DataColumnGroup("Compute Information", True)
        AddManagedAttributeColumn(sMode, sMode, GetType(String), dcg, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn(sAverageArea, "Avg Area", GetType(Single), dcg, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sMinElev, "Min Elev", GetType(Single), dcg, DataColumnViewState.FreeRange, False)
        ' This column holds an IVolumeElevationInfo object rather than points. It can be a fixed
        ' table or a terrain query.
        AddAttributeColumn(sVolumeElevation, GetType(IVolumeElevationInfo), dcg, DataColumnViewState.GrayedOut)
        ' The count is computed from the curve each time it is requested. A feature with no info
        ' gives 0, and a 25-point curve gives 25.
        AddManagedWriteOnlyAttributeColumn(Of Integer)(sVolElevCount, Function(fid)
                                                                          Dim curve = GetVolumeElevationCurve(fid)
                                                                          Return If(curve Is Nothing, 0, curve.Count)
                                                                      End Function)
        AddAttributeColumn("Track Terrain", GetType(Boolean), Nothing, DataColumnViewState.FreeRange)
        AddAttributeColumn("Auto Update", GetType(Boolean), Nothing, DataColumnViewState.Invisible)
        AddAttributeColumn(sIsDefaultName, GetType(Boolean), Nothing, DataColumnViewState.Invisible)
    End Sub
    ''' <summary>
    ''' Reads polygons first, then attributes, then curves, so that attribute rows and curves land
    ''' on features that already exist. If the group is absent, nothing is read.
    ''' </summary>
    Protected Sub HDFLoadFeatureTable(ByVal hr As H5Assist.VB.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        If Not hr.ExistsAsGroup(HDFGroupName) Then Exit Sub
        HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroupName & "/Polygon", False, False)
        ' Polygon orientation is normalised before any attribute is attached.
        EnsurePositivePolygonOrientations()
        Dim strAttPath = HDFGroupName & "/Attributes"
        ' Files with an "Attributes" dataset use the managed columns. Files without one fall back
        ' to the older layout, which stores only names.
        If hr.ExistsAsDataset(strAttPath) Then
            ReadManagedColumns(hr, strAttPath)
        Else
            HDFLoadFeatureTable_503(hr)
        End If
        ' Curves are assigned by position, so list i goes to feature i. The stored order must
        ' match the polygon order.
        Dim lstOfListOfPoint2D = HDF5Storage.ReadPointCollection(hr, HDFGroupName & "/Volume Elevation")
        For i = 0 To lstOfListOfPoint2D.Count - 1
            SetVolumeElevationCurve(i, lstOfListOfPoint2D(i))
        Next
        ' Loaded curves are fixed in-memory tables, so terrain tracking is switched off for every
        ' feature after loading.
        For i = 0 To FeatureCount() - 1
            SetTrackTerrain(i, False)
        Next
    End Sub
    ''' <summary>
    ''' Fallback for files with no Attributes dataset. Only the Name column is filled.
    ''' </summary>
    Private Sub HDFLoadFeatureTable_503(ByVal hr As H5Assist.VB.H5Reader)
        HDF5Storage.ReadStringColumn(Me, hr, HDFGroupName & "/Names", "Name", Nothing)
    End Sub
    Protected Sub HDFSaveFeatureTable(ByVal hw As H5Assist.VB.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' An empty layer deletes the whole group, so no polygons or curves from an earlier save
        ' remain.
        If FeatureCount() = 0 Then hw.Delete(HDFGroupName) : Exit Sub
        hw.CreateGroup(HDFGroupName)
        HDF5Storage.WritePolygonFeatures(Me, hw, HDFGroupName & "/Polygon")
        WriteManagedColumns(hw, HDFGroupName & "/Attributes")
        ' Curves come from VolumeElevationCurves, one per feature in index order. This matches the
        ' order in which HDFLoadFeatureTable assigns them back.
        HDF5Storage.WritePointCollection(hw, HDFGroupName & "/Volume Elevation", VolumeElevationCurves(), "Volume", "Elevation")
    End Sub
    ''' <summary>
    ''' Format is an Int32 count, then for each feature its polygon followed by its name. No other
    ''' attribute is written. The shared Stream reads this same order.
    ''' </summary>
    Public Sub Stream(ByVal bw As IO.BinaryWriter)
        bw.Write(FeatureCount())
        For i = 0 To FeatureCount() - 1
            Polygon(i).Stream(bw)
            Utility.Systems.Pipe.WriteString(bw, GetFeatureName(i))
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds a layer from the format written by the instance Stream. Reload and feature-changed
    ''' suppression are turned on before the first AddFeature.
    ''' </summary>
    Public Shared Function Stream(ByVal br As IO.BinaryReader, ByVal geom As RASGeometry) As RASStorageArea
        Dim rsa = New RASStorageArea(geom)
        rsa.InitializeEmptyFeatureTable()
        rsa.SuppressTableReload(True)
        rsa.SuppressFeatureChanged(True)
        ' The count is read once as the loop bound. Because the table starts empty, i is the index
        ' of the feature just added.
        For i = 0 To br.ReadInt32() - 1
            Dim pg = RasMapperLib.Polygon.Stream(br)
            rsa.AddFeature(pg)
            ' Names go through SetFeatureName, which also clears each feature's default-name flag.
            rsa.SetFeatureName(i, Utility.Systems.Pipe.ReadString(br))
        Next
        Return rsa
    End Function
#End Region
#Region "RasMapper Stuff"

#Region "Write HDF to support RasMapper calculation of storage area area / progress bar."
    ''' <summary>
    ''' Steps run in order: clear old subgroups, return True at once for an empty layer, process
    ''' infiltration, then percent impervious, and return False at the first association that fails.
    ''' Polygon areas are written last; an invalid polygon gets area 0. For example, three polygons
    ''' with the second invalid give {A0, 0, A2}.
    ''' </summary>
    Public Function CompleteForComputations(ByVal prog As ProgressReporter) As Boolean
        CleanAssociationPropertyTables()
        If FeatureCount() = 0 Then Return True
        If Not ProcessAssociationForComputations(Geometry.InfiltrationAssociation, Geometry.InfiltrationResampler, prog) Then Return False
        If Not ProcessAssociationForComputations(Geometry.PercentImperviousAssociation, Geometry.PercentImperviousResampler, prog) Then Return False
        Using hw = New H5Assist.VB.H5Writer(SourceFilename)
            hw.WriteArray("Geometry/Storage Areas/Polygon Area",
                          Polygons.Select(Function(pg) If(RasMapperLib.Polygon.IsValidPolygon(pg), pg.Area, 0)).ToArray)
        End Using
        Return True
    End Function
    Private Sub CleanAssociationPropertyTables()
        Using hw = New H5Assist.VB.H5Writer(SourceFilename)
            CleanAssociationPropertyTables(hw)
        End Using
    End Sub
    ''' <summary>
    ''' Deletes each group name returned under the storage-area group, so association tables from an
    ''' earlier run do not linger. If the group is missing, nothing happens.
    ''' </summary>
    Private Sub CleanAssociationPropertyTables(ByVal hw As H5Assist.VB.H5Writer)
        If Not hw.ExistsAsGroup(HDFGroupName) Then Exit Sub
        For Each gp In hw.GetFullyQualifiedGroupNames(HDFGroupName)
            hw.Delete(gp)
        Next
    End Sub
    Private Function ProcessAssociationForComputations(ByVal association As GeometryAssociation,
                                                       ByVal resampler As Geospatial.Rasters.Classifications.ParameterResampler,
                                                       ByVal reporter As ProgressReporter) As Boolean
        Using hw = New H5Assist.VB.H5Writer(SourceFilename)
            ' Each association opens its own writer on the source file. On failure the message
            ' names the feature and puts the association name in parentheses.
            Return RASGeometry.ProcessPolygonAssociations(hw, HDFGroupName, Polygons.ToList(), association, resampler,
                                                          Function(idx) "Fatal resampling error for Storage Area " _
                                                                        & GetFeatureName(idx) & " " _
                                                                        & association.AssociationName.InParentheses(),
                                                          reporter)
        End Using
    End Function
#End Region
    ''' <summary>
    ''' Returns Nothing when the geometry has no results. Otherwise it returns Stage and Net Inflow,
    ''' in that order. fid is passed as the index into the time-series datasets, so feature order
    ''' must match the results order.
    ''' </summary>
    Public Function ReadSA(ByVal fid As Integer) As List(Of TimeSeriesVariable)
        Dim res = Geometry.Results
        If res Is Nothing Then Return Nothing
        Dim vars As New List(Of TimeSeriesVariable)
        Dim variablesPath = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.StorageAreas.StorageAreaVariables(GetFeatureName(fid))
        Dim varUnits As String(,) = Nothing
        Using hr = New H5Assist.VB.H5Reader(Geometry.Results.SourceFilename)
            ' Units are read only when both the dataset and its "Variable_Unit" attribute exist.
            ' Otherwise both unit strings stay empty.
            If hr.ExistsAsDataset(variablesPath) AndAlso hr.ExistsAsAttribute(variablesPath, "Variable_Unit") Then
                hr.ReadAttribute(Of String)(variablesPath, "Variable_Unit", varUnits)
            End If
        End Using
        Dim stageUnits = "", ofUnits = ""
        If varUnits IsNot Nothing Then
            ' Each row pairs a variable name in column 0 with its unit in column 1. If a name
            ' repeats, the last matching row wins.
            For i = 0 To varUnits.GetLength(0) - 1
                If varUnits(i, 0) = "Stage" Then stageUnits = varUnits(i, 1)
                If varUnits(i, 0) = "Net Inflow" Then ofUnits = varUnits(i, 1)
            Next
        End If
        Dim stageValues As Single() = Nothing
        res.ReadUnsteadyTimeSeries("Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Storage Areas/Water Surface", fid, stageValues, True)
        vars.Add(New TimeSeriesVariable("Stage", stageUnits, stageValues))
        Dim ofValues As Single() = Nothing
        res.ReadUnsteadyTimeSeries("Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Storage Areas/Flow", fid, ofValues, True)
        vars.Add(New TimeSeriesVariable("Net Inflow", ofUnits, ofValues))
        Return vars
    End Function
    ''' <summary>
    ''' Same logic as ReadSA, but every path has "Base Output" replaced by "DSS Hydrograph Output",
    ''' including the units dataset path.
    ''' </summary>
    Public Function ReadSA_DSSHydrograph(ByVal fid As Integer) As List(Of TimeSeriesVariable)
        Dim res = Geometry.Results
        If res Is Nothing Then Return Nothing
        Dim vars As New List(Of TimeSeriesVariable)
        Dim variablesPath = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.StorageAreas.StorageAreaVariables(GetFeatureName(fid)).Replace("Base Output", "DSS Hydrograph Output")
        Dim varUnits As String(,) = Nothing
        Using hr = New H5Assist.VB.H5Reader(Geometry.Results.SourceFilename)
            If hr.ExistsAsDataset(variablesPath) AndAlso hr.ExistsAsAttribute(variablesPath, "Variable_Unit") Then
                hr.ReadAttribute(Of String)(variablesPath, "Variable_Unit", varUnits)
            End If
        End Using
        Dim stageUnits = "", ofUnits = ""
        If varUnits IsNot Nothing Then
            For i = 0 To varUnits.GetLength(0) - 1
                If varUnits(i, 0) = "Stage" Then stageUnits = varUnits(i, 1)
                If varUnits(i, 0) = "Net Inflow" Then ofUnits = varUnits(i, 1)
            Next
        End If
        Dim stageValues As Single() = Nothing
        Dim stagePath = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Storage Areas/Water Surface".Replace("Base Output", "DSS Hydrograph Output")
        res.ReadUnsteadyTimeSeries(stagePath, fid, stageValues, True)
        vars.Add(New TimeSeriesVariable("Stage", stageUnits, stageValues))
        Dim ofValues As Single() = Nothing
        Dim ofPath = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Storage Areas/Flow".Replace("Base Output", "DSS Hydrograph Output")
        res.ReadUnsteadyTimeSeries(ofPath, fid, ofValues, True)
        vars.Add(New TimeSeriesVariable("Net Inflow", ofUnits, ofValues))
        Return vars
    End Function
#End Region

#Region "Feature Properties"
    Protected Overrides Sub OnFeatureChanged(ByVal args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        ' Only added features are set up. Every other change type falls through with no action.
        For Each i In args.FeatureIndicesChanged
            Select Case args.ChangeType
                Case FeatureChangedType.FeatureAdded : SetupNewStorageArea(i)
                Case Else
            End Select
        Next
    End Sub
    ''' <summary>
    ''' The default-name flag is set after SetUniqueFeatureName, so it ends True whatever that call
    ''' did. A new area starts with a terrain-tracking curve and Auto Update on.
    ''' </summary>
    Private Sub SetupNewStorageArea(ByVal saID As Integer)
        SetUniqueFeatureName(saID)
        SetIsDefaultName(saID, True)
        SetVolumeElevationCurveTrackTerrain(saID)
        SetAutoUpdate(saID, True)
    End Sub
    Public Function GetIsDefaultName(ByVal fid As Integer) As Boolean
        Return FeatureTable.GetBoolean(fid, sIsDefaultName)
    End Function
    Public Sub SetIsDefaultName(ByVal fid As Integer, ByVal value As Boolean)
        FeatureRow(fid)(sIsDefaultName) = value
    End Sub

    Public Overrides Property FeaturesRequireUniqueNames As Boolean

    ''' <summary>
    ''' Every explicit rename marks the name as no longer the default.
    ''' </summary>
    Public Overrides Sub SetFeatureName(ByVal fid As Integer, ByVal newName As String)
        FeatureRow(fid)("Name") = newName
        SetIsDefaultName(fid, False)
    End Sub
    ''' <summary>
    ''' Wraps the given points in a fixed InMemoryVolumeElevationInfo, so later polygon or terrain
    ''' edits do not change it.
    ''' </summary>
    Public Sub SetVolumeElevationCurve(ByVal saId As Integer, ByVal volElevCurve As IList(Of Point2D))
        FeatureRow(saId)(sVolumeElevation) = New InMemoryVolumeElevationInfo(volElevCurve)
    End Sub
    Public Sub SetVolumeElevationCurveTrackTerrain(ByVal saId As Integer)
        ' Builds the query from the feature's current polygon and Geometry.Terrain, and flags
        ' Track Terrain.
        SetVolumeElevationCurve(saId, New TerrainQueryVolumeElevationInfo(Polygon(saId), Geometry.Terrain, 0.01))
        SetTrackTerrain(saId, True)
    End Sub
    Public Sub SetVolumeElevationCurve(ByVal saId As Integer, ByVal curveInfo As IVolumeElevationInfo)
        FeatureRow(saId)(sVolumeElevation) = curveInfo
    End Sub
    ''' <summary>
    ''' Returns Nothing when the cell holds no IVolumeElevationInfo. Otherwise the table comes from
    ''' info.GetTable.
    ''' </summary>
    Public Function GetVolumeElevationCurve(ByVal saId As Integer) As Point2DCollection
        Dim info = TryCast(FeatureRow(saId)(sVolumeElevation), IVolumeElevationInfo)
        If info Is Nothing Then Return Nothing
        Return info.GetTable()
    End Function
    ''' <summary>
    ''' True only when the stored info is a terrain query. A fixed table or a missing value gives
    ''' False.
    ''' </summary>
    Public Function IsVolumeElevationCurveFromTerrain(ByVal saId As Integer) As Boolean
        Dim info = TryCast(FeatureRow(saId)(sVolumeElevation), IVolumeElevationInfo)
        If info Is Nothing Then Return False
        If TypeOf info IsNot TerrainQueryVolumeElevationInfo Then Return False
        Return True
    End Function
    Private Sub SetTrackTerrain(ByVal fid As Integer, ByVal value As Boolean)
        FeatureRow(fid)("Track Terrain") = value
    End Sub
    Private Function GetTrackTerrain(ByVal fid As Integer) As Boolean
        Return FeatureTable.GetBoolean(fid, "Track Terrain")
    End Function

    Private Sub SetAutoUpdate(ByVal fid As Integer, ByVal value As Boolean)
        FeatureRow(fid)("Auto Update") = value
    End Sub
    Public Function GetAutoUpdate(ByVal fid As Integer) As Boolean
        Return FeatureTable.GetBoolean(fid, "Auto Update")
    End Function

    ''' <summary>
    ''' Returns Single.MinValue when there is no curve or it is empty. Otherwise it takes the Y
    ''' (elevation) of the first point. For example, {(0,100),(500,101)} gives 100.
    ''' </summary>
    Public Function MinElevation(ByVal saID As Integer) As Single
        Dim dataTable = GetVolumeElevationCurve(saID)
        If dataTable Is Nothing OrElse dataTable.Count = 0 Then Return Single.MinValue
        Return dataTable.First().Y
    End Function
#End Region

    ''' <summary>
    ''' Lazy and in index order. The sequence holds one entry per feature, with Nothing for features
    ''' that have no curve info.
    ''' </summary>
    Public Iterator Function VolumeElevationCurves() As IEnumerable(Of Point2DCollection)
        For i = 0 To FeatureCount() - 1
            Yield GetVolumeElevationCurve(i)
        Next
    End Function
End Class
