' Manages the 2D flow area meshes of a RAS geometry as rows of a feature table. Each row holds one
' MeshFV2D together with its name, Manning's n and filter tolerances in managed columns, plus
' hidden bookkeeping columns. Meshes are loaded from and saved to the geometry HDF under one root
' group. They are regenerated from perimeters, mesh points and breaklines when flagged out of
' date, and they can be streamed over a binary pipe. Property tables (face area–elevation and cell
' volume–elevation data) are checked against the terrain, land-cover and classification
' associations and the tolerances stamped on each mesh group, and CreatePropertyTables rebuilds
' them when stale. Read helpers load those tables back, and result helpers compare engine face
' flows with flows rebuilt from the tables.
Imports System.ComponentModel
Imports System.IO
Imports H5Assist.VB

Public Class RASD2FlowArea
	Inherits MeshFeatureLayer
	Implements IGeometryLayer
	''' <summary>
	''' Gives IGeometryLayer callers the shared root group path; the value is the same for every
	''' instance.
	''' </summary>
	Private ReadOnly Property IGeometryLayer_HDFGroupName As String = HDFGroupName Implements IGeometryLayer.HDFGroupName


#Region " Static / Const Members "
	Public Const UseNewCreatePropertyTables As Boolean = False
	''' <summary>
	''' These strings serve both as feature-table column names and as the HDF attribute names that
	''' CreatePropertyTables stamps on each mesh group.
	''' ShouldRecomputePropertiesFromFilterToleranceChanges reads the attributes back by the same
	''' names, so renaming one makes every existing table look out of date, because a missing
	''' attribute reads as NaN.
	''' </summary>
	Public Const sManningsN As String = "Manning's n"
	Public Const sCellVolumeTol As String = "Cell Volume Tolerance"
	Public Const sCellMinAreaFraction As String = "Cell Minimum Area Fraction"
	Public Const sFaceProfileTol As String = "Face Profile Tolerance"
	Public Const sFaceElevAreaTol As String = "Face Area Elevation Tolerance"
	Public Const sFaceAreaConveyanceRatioTol As String = "Face Area Conveyance Ratio"
	Public Const sFaceLaminarDepth As String = "Laminar Depth"

	''' <summary>
	''' Invisible column holding the PartialMesh built for the current view by
	''' RecomputePartialMeshes; NotifyMeshInputsChanged and ComputeMeshesFromInputs clear it.
	''' </summary>
	Private Const sPartialMesh As String = "Partial Mesh"

	Public Const sPlotNValues As String = "Plot n Values"
	''' <summary>
	''' HDFSaveFeatureTable rewrites a mesh group only when this flag is set. Loading clears it, and
	''' adding a feature or regenerating a mesh sets it.
	''' </summary>
	Public Const sMeshHasBeenRecomputed As String = "Mesh Recomputed"
	''' <summary>
	''' Drives GetOutOfDateMeshes: a false value here makes ComputeOutOfDateMeshes regenerate that
	''' mesh.
	''' </summary>
	Private Const sCurrentComputedMeshUpToDate As String = "Current Computed Mesh Up to Date"

	''' <summary>
	''' Root HDF group of all meshes. Each mesh lives in a subgroup named after its feature (see
	''' MakeMeshGroupName), so feature names double as HDF paths and must be unique.
	''' </summary>
	Public Const HDFGroupName As String = "Geometry/2D Flow Areas"

	''' <summary>
	''' Returned by ForwardEditRequestsToParent; nothing in this class changes it.
	''' </summary>
	Private _ForwardEditRequestsToParent As Boolean = True

	''' <summary>
	''' Fallback n used when a row's n is NaN and when land-cover sampling yields no usable value.
	''' </summary>
	Public Const DefaultMannValue As Single = 0.06F
	Public Const DefaultFaceConveyanceTol As Single = 0.02F
	''' <summary>
	''' Lower bound checked by HasFatalPropertyTableStates; the conveyance ratio must lie in
	''' [0.0001, 1].
	''' </summary>
	Public Const MinimumFaceConveyanceTol As Single = 0.0001F
	Public Const DefaultCellMinAreaFraction As Single = 0.01F

	Private Const USE_NEW_LC_COMPUTE_METHOD As Boolean = True

	Public Shared EnableTestMagnetizationChanges As Boolean = True
	Public Shared BlankingRatio As Single = 0.4F
	Public Shared FaceCollapseBreaklineRatio As Single = 0.4F

	''' <summary>
	''' In English units this returns 0.01 (the value of DefaultCellMinAreaFraction); otherwise it
	''' returns 0.003. The next two defaults follow the same rule.
	''' </summary>
	Public Shared Function DefaultCellVolFilterTol() As Single
		If SharedData.Units = UnitSystem.English Then Return DefaultCellMinAreaFraction
		Return 0.003
	End Function
	Public Shared Function DefaultFaceProfileFilterTol() As Single
		If SharedData.Units = UnitSystem.English Then Return DefaultCellMinAreaFraction
		Return 0.003
	End Function
	Public Shared Function DefaultFaceAreaElevFilterTol() As Single
		If SharedData.Units = UnitSystem.English Then Return DefaultCellMinAreaFraction
		Return 0.003
	End Function
	''' <summary>
	''' Returns 0.2 in English units; otherwise it returns 0.06, the value of DefaultMannValue.
	''' </summary>
	Public Shared Function DefaultLaminarDepthTol() As Single
		If SharedData.Units = UnitSystem.English Then Return 0.2F
		Return DefaultMannValue
	End Function

#End Region

#Region " Members "
	''' <summary>
	''' These selection trackers use -1 to mean nothing is active.
	''' </summary>
	Private _activeMeshID As Integer = -1
	Private _activeCellIndex As Integer = -1
	Private _activeFacePointIndex As Integer = -1
	Private _activeFaceIndex As Integer = -1
	Private _closestActiveComponent As SelectedComponent = SelectedComponent.None
	Private _Geometry As RASGeometry


	''' <summary>
	''' Nothing in this class assigns it, so CanEdit stays False.
	''' </summary>
	Private _CanEdit As Boolean = False
#End Region

#Region " Properties "
	Private Enum MeshExportType
		Point
		Points
		Polygon
	End Enum
	''' <summary>
	''' Names the kind of mesh element nearest a pick, as held in _closestActiveComponent.
	''' </summary>
	Enum SelectedComponent
		None
		Cell
		Face
		FacePoint
	End Enum

	''' <summary>
	''' Consumed by the private CreatePropertyTables overload, which maps each value to a progress
	''' reporter; PopupWindow throws NotImplementedException there.
	''' </summary>
	Public Enum ProgressReportingType
		ConsoleWriteline
		SharedDataReportMessage
		PopupWindow
		None
	End Enum

	Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
		Get
			Return Me._Geometry
		End Get
	End Property
	Public Overrides ReadOnly Property CanEdit As Boolean
		Get
			Return Me._CanEdit
		End Get
	End Property


	Public Overrides ReadOnly Property DefaultLayerName As String
		Get
			Return "2D Flow Areas"
		End Get
	End Property


	Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
		Get
			Return _ForwardEditRequestsToParent
		End Get
	End Property

#End Region
	''' <summary>
	''' Passes the geometry's file as the layer source, so every HDF read and write here targets
	''' that geometry file through SourceFilename.
	''' </summary>
	Sub New(geometry As RASGeometry)
		MyBase.New("2D Flow Areas", geometry.SourceFilename)

		_Geometry = geometry

	End Sub

	''' <summary>
	''' Adds the user-visible name, n and tolerance columns, a computed cell count, and three
	''' invisible bookkeeping columns that hold per-row state and are never shown.
	''' </summary>
	Protected Overrides Sub LoadDefaultAttributeColumns()

		MyBase.LoadDefaultAttributeColumns()

		Dim dcgNodeInVariables As DataColumnGroup = New DataColumnGroup("Node Information", True)
		Me.AddManagedAttributeColumn("Name", "Name", GetType(String), dcgNodeInVariables, DataColumnViewState.FreeRange, False)
		Me.AddManagedAttributeColumn(sManningsN, "Mann", GetType(Single), dcgNodeInVariables, DataColumnViewState.FreeRange, False)

		Dim dcgTolerances As DataColumnGroup = New DataColumnGroup("Tolerances", True)
		Me.AddManagedAttributeColumn(sCellVolumeTol, "Cell Vol Tol", GetType(Single), dcgTolerances, DataColumnViewState.FreeRange, False)
		Me.AddManagedAttributeColumn(sCellMinAreaFraction, "Cell Min Area Fraction", GetType(Single), dcgTolerances, DataColumnViewState.FreeRange, False)
		Me.AddManagedAttributeColumn(sFaceProfileTol, "Face Profile Tol", GetType(Single), dcgTolerances, DataColumnViewState.FreeRange, False)
		Me.AddManagedAttributeColumn(sFaceElevAreaTol, "Face Area Tol", GetType(Single), dcgTolerances, DataColumnViewState.FreeRange, False)
		Me.AddManagedAttributeColumn(sFaceAreaConveyanceRatioTol, "Face Conv Ratio", GetType(Single), dcgTolerances, DataColumnViewState.FreeRange, False)
		Me.AddManagedAttributeColumn(sFaceLaminarDepth, sFaceLaminarDepth, GetType(Single), dcgTolerances, DataColumnViewState.FreeRange, False)

		' Computed on demand rather than stored: a missing or incomplete mesh reports 0, otherwise
		' only non-virtual cells are counted.
		Me.AddManagedWriteOnlyAttributeColumn(Of Integer)("Cell Count",
															Function(fid As Integer) As Integer
																Dim mesh As MeshFV2D = Me.Mesh(fid)
																If mesh Is Nothing OrElse Not mesh.IsComplete Then Return 0

																Return mesh.NonVirtualCellCount
															End Function)

		' These hidden columns carry the partial-mesh cache and the up-to-date/recomputed flags
		' that the load, save and regeneration methods coordinate through.
		AddAttributeColumn(sPartialMesh, GetType(PartialMesh), Nothing, DataColumnViewState.Invisible)
		AddAttributeColumn(sCurrentComputedMeshUpToDate, GetType(Boolean), Nothing, DataColumnViewState.Invisible)
		AddAttributeColumn(sMeshHasBeenRecomputed, GetType(Boolean), Nothing, DataColumnViewState.Invisible)

	End Sub


#Region " HDF Methods "

	''' <summary>
	''' Loads features in two passes. It first adds placeholder meshes so that table rows exist,
	''' then reads the managed columns into those rows, then builds each mesh from the HDF subgroup
	''' named by its row. Files without the Attributes dataset take the legacy path. Any exception
	''' ends the load with only its message kept.
	''' </summary>
	Protected Sub HDFLoadFeatureTable(hr As H5Reader)
		Try
			If hr.ExistsAsGroup(HDFGroupName) = False Then Return

			Dim attributeTablePath As String = $"{HDFGroupName}/Attributes"
			If (hr.ExistsAsDataset(attributeTablePath)) Then
				' The first dimension of the attribute dataset is the feature count; placeholders
				' must exist before ReadManagedColumns can fill their rows.
				Dim count As Integer = CInt(hr.GetDatasetDimensions(attributeTablePath)(0))
				For i As Integer = 0 To count - 1
					AddFeature(MeshFV2D.NullMesh)
				Next
				ReadManagedColumns(hr, attributeTablePath)
				For idx As Integer = 0 To count - 1
					' Names are trimmed before building the group path, so padding in the stored
					' name does not break the lookup.
					Dim name As String = GetFeatureName(idx).Trim
					Dim nextMesh As MeshFV2D = Nothing
					If hr.ExistsAsGroup($"{HDFGroupName}/{name}") Then

						' A mesh whose group is absent stays a NullMesh; any mesh not Complete
						' appends its status text to ErrorMessage without stopping the load.
						nextMesh = New MeshFV2D(hr, name, Nothing)
					Else
						nextMesh = MeshFV2D.NullMesh
					End If
					If nextMesh.MeshCompletionState <> RasMapperLib.Mesh.MeshStatus.Complete Then Me.ErrorMessage &= nextMesh.StatusMessage & Environment.NewLine
					SetFeature(idx, nextMesh)
				Next
			Else
				'We have a ras version <504 geometry (no managed columns)
				HDFLoadFeatureTable_503(hr)
			End If

			' Everything just read is treated as current and unchanged, so a following save leaves
			' the stored mesh groups untouched.
			For idx As Integer = 0 To FeatureCount() - 1
				SetMeshUpToDate(idx, True)
				SetMeshHasBeenRecomputed(idx, False)
			Next
		Catch ex As Exception

			' Replaces, rather than appends to, the per-mesh messages collected above.
			Me.ErrorMessage = ex.Message
		End Try
	End Sub

	Private Sub IGeometryLayer_HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
		HDFLoadFeatureTable(hr)
	End Sub

	''' <summary>
	''' Legacy layout with a Names dataset and separate n/tolerance datasets. Features are added
	''' first, then the columns are read into the existing rows; the Cell Minimum Area Fraction and
	''' Laminar Depth columns are not read on this path.
	''' </summary>
	Protected Sub HDFLoadFeatureTable_503(hr As H5Reader)
		Dim NamesDSName As String = $"{HDFGroupName}/Names"
		If Not hr.ExistsAsDataset(NamesDSName) Then Return

		Dim names As String() = Nothing
		hr.ReadDataset(NamesDSName, names)
		For idx As Integer = 0 To names.Count - 1
			names(idx) = names(idx).Trim

			Dim name As String = names(idx)
			Dim nextMesh As MeshFV2D = Nothing
			If hr.ExistsAsGroup($"{HDFGroupName}/{name}") Then

				nextMesh = New MeshFV2D(hr, name, Nothing)
			Else
				nextMesh = MeshFV2D.NullMesh
			End If
			If nextMesh.MeshCompletionState <> RasMapperLib.Mesh.MeshStatus.Complete Then Me.ErrorMessage &= nextMesh.StatusMessage & Environment.NewLine
			AddFeature(nextMesh)


		Next

		' Column reads come after all AddFeature calls because they write into rows that must
		' already exist.
		HDF5Storage.ReadStringColumn(Me, hr, NamesDSName, "Name", Nothing)
		HDF5Storage.ReadColumns(Me, hr, "Geometry/2D Flow Areas/Manning's n", {sManningsN})
		HDF5Storage.ReadColumns(Me, hr, "Geometry/2D Flow Areas/Tolerances", {sCellVolumeTol, sFaceProfileTol, sFaceElevAreaTol, sFaceAreaConveyanceRatioTol})

	End Sub

	''' <summary>
	''' With no features the whole root group is deleted. Otherwise names are made unique (they
	''' become HDF paths), stale meshes are regenerated, and the attribute table is written. Each
	''' mesh group is then deleted if the mesh is missing or incomplete, rewritten if flagged
	''' recomputed, and left as is otherwise.
	''' </summary>
	Protected Sub HDFSaveFeatureTable(hw As H5Writer)
		If FeatureCount = 0 Then
			hw.Delete(HDFGroupName)
			Return
		End If
		EnsureAllFeaturesHaveUniqueNames()
		' Regenerating here means the recomputed flags checked below already include meshes
		' rebuilt during this save.
		ComputeOutOfDateMeshes(True)
		If hw.ExistsAsGroup(HDFGroupName) = False Then hw.CreateGroup(HDFGroupName)

		Dim attributeTablePath As String = $"{HDFGroupName}/Attributes"
		' The attribute table is written from this layer's columns merged with the perimeter
		' layer's column definitions.
		DatatableManager.Merge(Geometry.MeshPerimeters.DatatableManager).Write(hw, attributeTablePath, FeatureTable)

		' One timestamp is shared by every mesh group written in this save.
		Dim timeStamp As String = Utilities.DSS.ConvertToDSSDateTime(Date.Now)
		For idx As Integer = 0 To FeatureCount() - 1
			Dim mesh As MeshFV2D = Me.Mesh(idx)
			' A missing or incomplete mesh keeps no group on disk, so stale tables for it cannot
			' be read back.
			If mesh Is Nothing OrElse mesh.IsComplete = False Then

				Dim meshName As String = GetFeatureName(idx)
				If hw.ExistsAsGroup($"{HDFGroupName}/{meshName}") Then
					hw.Delete($"{HDFGroupName}/{meshName}")
				End If

			Else
				If GetMeshHasBeenRecomputed(idx) Then
					mesh.SaveMesh(hw, GetFeatureName(idx), timeStamp, Nothing)

				End If
			End If

		Next

	End Sub

	Private Sub IGeometryLayer_HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
		HDFSaveFeatureTable(hw)
	End Sub


#End Region

	''' <summary>
	''' On FeatureAdded, each new row gets a NullMesh in place of Nothing and the default n and
	''' tolerances, and it is flagged recomputed so the next save writes it. Mesh caches are cleared
	''' on every kind of change.
	''' </summary>
	Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)

		MyBase.OnFeatureChanged(args)

		If args.ChangeType = FeatureChangedType.FeatureAdded Then
			For Each fnum In args.FeatureIndicesChanged
				If Me.Feature(fnum) Is Nothing Then SetFeature(fnum, MeshFV2D.NullMesh)
				SetManningsN(fnum, DefaultMannValue)
				SetFilterTolCellVol(fnum, DefaultCellVolFilterTol)
				SetFilterCellMinAreaFrac(fnum, DefaultCellMinAreaFraction)
				SetFilterTolFaceProfile(fnum, DefaultFaceProfileFilterTol)
				SetFilterTolFaceElevArea(fnum, DefaultFaceAreaElevFilterTol)
				SetFaceAreaConveyanceRatioTol(fnum, DefaultFaceConveyanceTol)
				SetFaceLaminarDepth(fnum, DefaultLaminarDepthTol)
				SetMeshHasBeenRecomputed(fnum, True)
			Next
		End If
		SharedData.ClearAllMeshCaches()
	End Sub

#Region " Streaming and IPC (Pipe ) Methods "
	''' <summary>
	''' Writes the feature count, then for each mesh its streamed geometry, its name and seven
	''' Singles in a fixed order (n, cell volume tol, min area fraction, face profile tol, face
	''' elevation-area tol, conveyance ratio, laminar depth). The shared Stream reader below must
	''' read in exactly this order.
	''' </summary>
	Public Sub Stream(bw As BinaryWriter)
		bw.Write(Me.FeatureCount)
		For featureID As Integer = 0 To Me.FeatureCount - 1
			Me.Mesh(featureID).Stream(bw)
			Utility.Systems.Pipe.WriteString(bw, GetFeatureName(featureID))
			bw.Write(GetManningsN(featureID))
			bw.Write(GetFilterTolCellVol(featureID))
			bw.Write(GetFilterCellMinAreaFrac(featureID))
			bw.Write(GetFilterTolFaceProfile(featureID))
			bw.Write(GetFilterTolFaceElevArea(featureID))
			bw.Write(GetFaceAreaConveyanceRatioTol(featureID))
			bw.Write(GetFaceLaminarDepth(featureID))
		Next

	End Sub

	''' <summary>
	''' Rebuilds a layer from the pipe format written by the instance Stream. Table reloads and
	''' feature-changed handling are suppressed before any feature is added.
	''' </summary>
	Public Shared Function Stream(br As BinaryReader, geom As RASGeometry) As RASD2FlowArea
		Dim streamer As RASD2FlowArea = New RASD2FlowArea(geom)
		streamer.InitializeEmptyFeatureTable()
		streamer.SuppressTableReload(True)
		streamer.SuppressFeatureChanged(True)
		' VB evaluates the For limit once, so the count is read from the stream a single time
		' before the first mesh.
		For featureIDX As Integer = 0 To br.ReadInt32() - 1
			Dim mesh As MeshFV2D = MeshFV2D.Stream(br)
			streamer.AddFeature(mesh)
			streamer.SetFeatureName(featureIDX, Utility.Systems.Pipe.ReadString(br))
			streamer.SetManningsN(featureIDX, br.ReadSingle)
			streamer.SetFilterTolCellVol(featureIDX, br.ReadSingle)
			streamer.SetFilterCellMinAreaFrac(featureIDX, br.ReadSingle)
			streamer.SetFilterTolFaceProfile(featureIDX, br.ReadSingle)
			streamer.SetFilterTolFaceElevArea(featureIDX, br.ReadSingle)
			streamer.SetFaceAreaConveyanceRatioTol(featureIDX, br.ReadSingle)
			streamer.SetFaceLaminarDepth(featureIDX, br.ReadSingle)
		Next

		Return streamer

	End Function

#End Region

#Region "Plot Source Methods"

	''' <summary>
	''' Adds a "Plot n Values" option, off by default, to the base plot options.
	''' </summary>
	Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
		Dim plotOptions As List(Of PlotOption) = MyBase.GetStaticPlotOptions()

		plotOptions.Add(New PlotOption(RASD2FlowArea.sPlotNValues, "", False))
		Return plotOptions
	End Function


#End Region

#Region " Property Tables "

	''' <summary>
	''' Stores the pin flag as an integer attribute (1 or 0) on the root group, creating the group
	''' if needed. While it is set, EnsurePropertyTables skips all recomputation.
	''' </summary>
	Public Sub SetPinnedPropertyTables(value As Boolean)

		Using hw As New H5Writer(Me.SourceFilename)

			If hw.ExistsAsGroup(HDFGroupName) = False Then hw.CreateGroup(HDFGroupName)

			Dim iVal As Integer = 0
			If value = True Then iVal = 1 Else iVal = 0
			hw.WriteAttribute(Of Integer)(HDFGroupName, "Pin Property Tables", iVal)

		End Using

	End Sub


	''' <summary>
	''' Any failure reads as unpinned: missing file, missing group, missing attribute or an
	''' exception. Only a stored non-zero value returns True.
	''' </summary>
	Public Function GetPinnedPropertyTables() As Boolean

		If Not File.Exists(Me.SourceFilename) Then Return False

		Try
			Using hr As New H5Reader(Me.SourceFilename)
				If hr.ExistsAsGroup(HDFGroupName) = False Then Return False

				Dim iAttribVal As Integer = 0
				If Not hr.TryReadAttributeScalar(HDFGroupName, "Pin Property Tables", iAttribVal) Then
					Return False
				Else
					If iAttribVal = 0 Then Return False
					Return True
				End If

			End Using

		Catch ex As Exception
		End Try

		Return False

	End Function


	''' <summary>
	''' Walks every mesh, decides from ContainsCurrentTables whether to rebuild its tables, and
	''' builds them. It returns False at the first mesh with a fatal or not-applicable state or a
	''' failed build, so later meshes are not processed. Returns True for an empty layer or pinned
	''' tables.
	''' </summary>
	Public Function EnsurePropertyTables(Optional forceRecompute As Boolean = False,
										 Optional verboseMessages As Boolean = True,
										 Optional simpleTables As Boolean = False,
										 Optional prog As Utility.Progress.ProgressReporter = Nothing) As Boolean
		If prog Is Nothing Then prog = Utility.Progress.ProgressReporter.None

		If FeatureCount() = 0 Then Return True
		If GetPinnedPropertyTables() Then
			SharedData.ReportMessage("Did not recompute property tables - Tables are pinned. You may unpin via RasMapper or deleting this geometry .hdf file.")
			Return True
		End If

		Dim terrain As TerrainLayer = Geometry.Terrain
		For idx As Integer = 0 To FeatureCount() - 1
			Dim mesh As MeshFV2D = Me.Mesh(idx)
			Dim meshName As String = GetFeatureName(idx)
			Dim status As PropertyTablesState = ContainsCurrentTables(idx)
			' A fatal status on any mesh aborts the whole run, not just that mesh.
			If status.Status = TablesStatus.FatalError OrElse status.Status = TablesStatus.NotApplicable Then
				SharedData.ReportMessage($"{meshName}: {status.Message}", isError:=True)
				Return False
			End If

			Dim shouldRecompute As Boolean = False
			' Forced runs rebuild both Good and OutOfDate tables but still keep tables that cannot
			' be rebuilt; unforced runs rebuild only OutOfDate ones.
			If forceRecompute Then
				Select Case status.Status
					Case TablesStatus.OutOfDate, TablesStatus.Good
						shouldRecompute = True

					Case TablesStatus.CantRecomputeUseOldTables
						SharedData.ReportMessageGreen($"NOTE! {meshName}: {status.Message}", isError:=True)
						shouldRecompute = False

					Case Else
						shouldRecompute = False

				End Select
			Else
				If status.Status = TablesStatus.OutOfDate Then
					shouldRecompute = True
				Else
					If status.Status = TablesStatus.CantRecomputeUseOldTables Then
						SharedData.ReportMessageGreen($"NOTE! {meshName}: {status.Message}", isError:=False)
					Else
						If verboseMessages Then SharedData.ReportMessage($"{meshName}: {status.Message}", isError:=False)
					End If
					shouldRecompute = False
				End If
			End If

			If shouldRecompute Then
				' Reaching a rebuild without a terrain throws rather than returning False.
				If terrain Is Nothing Then
					Throw New Exception("The geometry needs to be associated with a Terrain layer to compute tables. Go to the GIS Tools\RAS Mapper window and right click on this geometry in the leftpanel and select 'Manage Geometry Associations ...' ")
				Else
					SharedData.ReportMessage($"Computing 2D Flow Area '{meshName}' tables: {status.Message}")
					Dim sw As Stopwatch = Stopwatch.StartNew()
					Using New WaitCursor(SharedData.RasMapper)
						' Progress goes to the console when no RasMapper window is present;
						' otherwise the SharedDataReportMessage type is used.
						If SharedData.RasMapper Is Nothing Then
							If CreatePropertyTables(idx, ProgressReportingType.ConsoleWriteline, simpleTables) = False Then Return False
						Else
							If CreatePropertyTables(idx, ProgressReportingType.SharedDataReportMessage, simpleTables) = False Then Return False
						End If
					End Using
					sw.Stop()
					SharedData.ReportMessage($"2D Flow Area '{meshName}' tables complete {Format(sw.ElapsedMilliseconds / 1000.0, "0.00")} sec")
				End If
			End If
		Next
		Return True
	End Function


	''' <summary>
	''' Checks run in a fixed order. First come fatal checks (result file, no terrain, incomplete
	''' mesh, invalid tolerances), then whether inputs are available to rebuild, then whether the
	''' stored tables match. If the tables can be rebuilt, the match result is returned as is. If
	''' not, a Good match becomes CantRecomputeUseOldTables and anything else becomes FatalError.
	''' </summary>
	Public Function ContainsCurrentTables(meshIdx As Integer) As PropertyTablesState

		Dim verificationError As PropertyTablesState = Nothing
		' Running this first also guarantees a terrain exists before CanComputePropertyTables
		' dereferences it.
		If HasFatalPropertyTableStates(meshIdx, verificationError) Then Return verificationError

		Dim cantComputeReason As String = ""
		' The reason text ends in a line break from AppendLine, which is why the messages below
		' join it directly to the next sentence.
		Dim canCompute As Boolean = CanComputePropertyTables(cantComputeReason)
		Dim verifiableStates = CheckPropertyTablesVerifiableStates(meshIdx, Me.Geometry.Terrain)
		If canCompute Then Return verifiableStates
		If verifiableStates.Status = TablesStatus.Good Then
			Return New PropertyTablesState(TablesStatus.CantRecomputeUseOldTables, $"Cannot recompute 2D property tables because: {cantComputeReason}Existing tables appear to match this geometry, so we'll use those.")
		ElseIf verifiableStates.Status = TablesStatus.OutOfDate Then
			Return New PropertyTablesState(TablesStatus.FatalError, $"Cannot recompute 2D property tables because: {cantComputeReason}Existing tables DO NOT match this geometry because: {verifiableStates.Message}")
		End If
		Return New PropertyTablesState(TablesStatus.FatalError, $"Cannot recompute 2D property tables because: {cantComputeReason}")
	End Function

	''' <summary>
	''' Returns True with a FatalError or NotApplicable status in the ByRef argument when tables
	''' cannot be built at all. Tolerance errors are gathered into one message so every bad value is
	''' reported together.
	''' </summary>
	Private Function HasFatalPropertyTableStates(meshIdx As Integer, ByRef status As PropertyTablesState) As Boolean
		If Geometry.IsResultFile Then
			status = New PropertyTablesState(TablesStatus.NotApplicable, $"Cannot recompute 2D property tables - This is a result, not a geometry. N/A.")
			Return True
		End If

		If Geometry.Terrain Is Nothing OrElse String.IsNullOrEmpty(Geometry.TerrainFilename) Then
			status = New PropertyTablesState(TablesStatus.FatalError, $"Cannot recompute 2D property tables - No terrain is associated with this geometry.
                                         Go to the GIS Tools\RAS Mapper window and right click on this geometry in the left 
                                         panel and select 'Manage Geometry Associations ...' ")
			Return True
		End If

		' An incomplete mesh has no faces or cells to build tables from.
		If Not Mesh(meshIdx).IsComplete Then
			status = New PropertyTablesState(TablesStatus.FatalError, $"Mesh {(GetFeatureName(meshIdx)).InSingleQuotes} was not created successfully.")
			Return True
		End If


		' Getters return NaN for empty cells, so the NaN checks below also catch tolerances that
		' were never set.
		Dim cellVolTol As Single = GetFilterTolCellVol(meshIdx)
		Dim minCellArea As Single = GetFilterCellMinAreaFrac(meshIdx)
		Dim faceProfileTol As Single = GetFilterTolFaceProfile(meshIdx)
		Dim faceElevAreaTol As Single = GetFilterTolFaceElevArea(meshIdx)
		Dim faceAreaConveyanceRatioTol As Single = GetFaceAreaConveyanceRatioTol(meshIdx)
		Dim faceLaminarDepth As Single = GetFaceLaminarDepth(meshIdx)

		Dim ErrSB As New System.Text.StringBuilder()
		Dim editsOk As Boolean = True
		' Zero is allowed and turns the filter off; negative and NaN values fail.
		If cellVolTol < 0 OrElse Single.IsNaN(cellVolTol) Then
			ErrSB.AppendLine($"Cell Volume Tolerance must be >= 0. (0=Off, Default={DefaultCellVolFilterTol().ToString})")
			editsOk = False
		End If

		If faceProfileTol < 0 OrElse Single.IsNaN(faceProfileTol) Then
			ErrSB.AppendLine($"Face Profile Tolerance must be >= 0. (0=Off, Default={DefaultFaceProfileFilterTol().ToString})")
			editsOk = False
		End If

		If faceElevAreaTol < 0 OrElse Single.IsNaN(faceElevAreaTol) Then
			ErrSB.AppendLine($"Face Area Elevation Tolerance must be >= 0. (0=Off, Default={DefaultFaceAreaElevFilterTol().ToString})")
			editsOk = False
		End If

		' The fraction must lie in [0, 1]; for example 1.5 fails and 0 turns the filter off.
		If minCellArea < 0 OrElse minCellArea > 1 OrElse Single.IsNaN(minCellArea) Then
			ErrSB.AppendLine($"Cell Minimum Area Fraction must be between 0 and 1. (0=Off, Default={DefaultCellMinAreaFraction.ToString})")
			editsOk = False
		End If


		' Unlike the other tolerances, zero is rejected: for example 0.00005 is below 0.0001 and
		' fails.
		If faceAreaConveyanceRatioTol < MinimumFaceConveyanceTol OrElse faceAreaConveyanceRatioTol > 1 OrElse Single.IsNaN(faceAreaConveyanceRatioTol) Then
			ErrSB.AppendLine($"Face Area Conveyance Ratio must be between {(MinimumFaceConveyanceTol).ToString} and 1. (Default={DefaultFaceConveyanceTol.ToString})")
			editsOk = False
		End If

		If faceLaminarDepth < 0 OrElse Single.IsNaN(faceLaminarDepth) Then
			ErrSB.AppendLine($"Laminar Depth must be >=0. (0=Off, Default={DefaultLaminarDepthTol().ToString})")
			editsOk = False
		End If

		' A single failing tolerance makes the whole mesh fatal.
		If Not editsOk Then
			status = New PropertyTablesState(TablesStatus.FatalError, ErrSB.ToString)
			Return True
		End If

		Return False
	End Function

	''' <summary>
	''' Returns False with the reasons when the terrain files or any associated layer are
	''' unavailable. Associations that are not set are skipped; a set association must resolve to a
	''' layer whose source files all exist.
	''' </summary>
	Private Function CanComputePropertyTables(ByRef whyCantWeCompute As String) As Boolean
		Dim terrain = Geometry.Terrain

		Dim bCreate As Boolean = True
		Dim ErrMsg As New System.Text.StringBuilder()
		If (Not terrain.AllSourceFilesExist()) Then
			bCreate = False
			ErrMsg.AppendLine("Terrain file(s) are missing.")
		End If

		' The lambda writes to the captured bCreate and ErrMsg, so each association adds its own
		' line to one combined message.
		Dim checkAssocation As Action(Of GeometryAssociation) =
			Sub(ga)
				If Not ga.HasAssociation Then Return
				If ga.Layer Is Nothing Then
					bCreate = False
					ErrMsg.AppendLine($"Error initializing {ga.AssociationName} layer.")
				Else
					If Not ga.Layer.AllSourceFilesExist Then
						bCreate = False
						ErrMsg.AppendLine($"{ga.AssociationName} file(s) are missing.")
					End If
				End If
			End Sub

		checkAssocation(Geometry.NValueAssociation)
		checkAssocation(Geometry.InfiltrationAssociation)
		checkAssocation(Geometry.PercentImperviousAssociation)
		checkAssocation(Geometry.SedimentSoilsAssociation)

		If bCreate = False Then
			whyCantWeCompute = ErrMsg.ToString()
			Return False
		End If
		Return True
	End Function

	''' <summary>
	''' Compares each tolerance and n stamped on the mesh group at the last build with the current
	''' row values. A missing attribute reads as NaN, and NaN never equals anything, so tables
	''' without stamps always count as changed. The message lists each change, e.g. "Laminar Depth
	''' changed from '0.2' to '0.1'".
	''' </summary>
	Private Function ShouldRecomputePropertiesFromFilterToleranceChanges(hr As H5Reader, meshIdx As Integer, ByRef msg As String) As Boolean

		Dim meshName = GetFeatureName(meshIdx)
		Dim meshGroup = MeshFV2D.MakeMeshGroupName(meshName)

		Dim shouldRecompute As Boolean = False
		Dim shouldRecomputeReason As String = "Tolerances have changed."

		Dim compareTols As Action(Of String, Single) =
			Sub(tolName, cur)
				Dim previousTol = hr.TryReadSingleAttributeScalar(meshGroup, tolName, Single.NaN)
				If (previousTol <> cur) Then
					shouldRecomputeReason &= Environment.NewLine & tolName & " changed from " & previousTol.ToString.InSingleQuotes & " to " & cur.ToString.InSingleQuotes
					shouldRecompute = True
				End If
			End Sub

		compareTols(sCellVolumeTol, GetFilterTolCellVol(meshIdx))
		compareTols(sFaceProfileTol, GetFilterTolFaceProfile(meshIdx))
		compareTols(sFaceElevAreaTol, GetFilterTolFaceElevArea(meshIdx))
		compareTols(sFaceAreaConveyanceRatioTol, GetFaceAreaConveyanceRatioTol(meshIdx))
		compareTols(sCellMinAreaFraction, GetFilterCellMinAreaFrac(meshIdx))
		compareTols(sFaceLaminarDepth, GetFaceLaminarDepth(meshIdx))
		compareTols(sManningsN, GetManningsN(meshIdx))

		' msg is assigned on both paths, so callers never see a stale value.
		If shouldRecompute Then msg = shouldRecomputeReason Else msg = ""
		Return shouldRecompute
	End Function

	''' <summary>
	''' Returns OutOfDate with a reason at the first stored fact that differs from the current
	''' inputs. In order it checks the file, the tables, the tolerances, the terrain name and date,
	''' the four associations, and the land-cover and infiltration region hashes. Good is returned
	''' only when every check passes.
	''' </summary>
	Private Function CheckPropertyTablesVerifiableStates(meshIdx As Integer, terrain As TerrainLayer) As PropertyTablesState

		Debug.Assert(terrain IsNot Nothing) 'We at least expect a terrain here. It could possibly be nothing if checking mesh boundary tables, not sure.

		Dim associatedNLayer As LandCoverLayer = Geometry.NValueLayer

		Dim meshName As String = GetFeatureName(meshIdx)
		Dim terrainFilename = Me.Geometry.TerrainFilename()

		If File.Exists(Me.SourceFilename) = False Then Return New PropertyTablesState(TablesStatus.OutOfDate, $"HDF geometry file does not exist.")

		Using hr As New H5Reader(Me.SourceFilename)
			Dim meshGroup As String = MeshFV2D.MakeMeshGroupName(meshName)
			' The cell volume info dataset stands for the whole table set; it is the last info
			' dataset CreatePropertyTables writes.
			If Not hr.ExistsAsGroup(meshGroup) OrElse Not hr.ExistsAsDataset($"{meshGroup}/Cells Volume Elevation Info") Then Return New PropertyTablesState(TablesStatus.OutOfDate, $"Property tables do not exist.")
			Dim filterTolChangeMsg As String = ""
			If ShouldRecomputePropertiesFromFilterToleranceChanges(hr, meshIdx, filterTolChangeMsg) Then Return New PropertyTablesState(TablesStatus.OutOfDate, filterTolChangeMsg)

			' The terrain name and date were stamped at the end of the last build; if either is
			' missing, the build is treated as not finished.
			Dim existingTerrainFilenameAttr As String = hr.TryReadStringAttributeScalar(meshGroup, "Terrain Filename", "")
			Dim existingTerrainFileDateAttr As String = hr.TryReadStringAttributeScalar(meshGroup, "Terrain File Date", "")
			If String.IsNullOrEmpty(existingTerrainFilenameAttr) OrElse String.IsNullOrEmpty(existingTerrainFileDateAttr) Then Return New PropertyTablesState(TablesStatus.OutOfDate, $"Property tables don't have associated terrain information.")

			' The stored name may match either the path relative to the geometry file or the bare
			' file name of the current terrain.
			If existingTerrainFilenameAttr <> Utilities.Path.MakeRelative(terrain.SourceFilename, Me.SourceFilename) AndAlso existingTerrainFilenameAttr <> Path.GetFileName(terrainFilename) Then Return New PropertyTablesState(TablesStatus.OutOfDate, $"Associated terrain has been changed.")

			' The date is only compared when the terrain file exists; a missing terrain file skips
			' this check.
			If File.Exists(terrain.SourceFilename) AndAlso Utilities.DSS.ConvertToDSSDateTime(FileDateTime(terrain.SourceFilename)) <> existingTerrainFileDateAttr Then Return New PropertyTablesState(TablesStatus.OutOfDate, $"Associated terrain has been updated.")

			' The land-cover association is read fresh from the file's Geometry group rather than
			' taken from the in-memory geometry, then compared with the copy saved in the mesh
			' group.
			Dim lcAssociation As New GeometryAssociation("Land Cover", Me.Geometry.SourceFilename, Function(ga) Geometry.NValueLayer)
			lcAssociation.LoadAssociation(hr, "Geometry", True)
			' Each association check returns Good, OutOfDate or FatalError; the first non-Good
			' result is returned.
			Dim associateCheck = CheckGeometryAssociation(hr, meshGroup, lcAssociation, "Manning's n layer")
			If associateCheck.Status <> TablesStatus.Good Then Return associateCheck
			associateCheck = CheckGeometryAssociation(hr, meshGroup, Geometry.InfiltrationAssociation, "Infiltration layer")
			If associateCheck.Status <> TablesStatus.Good Then Return associateCheck
			associateCheck = CheckGeometryAssociation(hr, meshGroup, Geometry.PercentImperviousAssociation, "Percent Impervious layer")
			If associateCheck.Status <> TablesStatus.Good Then Return associateCheck
			associateCheck = CheckGeometryAssociation(hr, meshGroup, Geometry.SedimentSoilsAssociation, "Sediment Bed Material layer")
			If associateCheck.Status <> TablesStatus.Good Then Return associateCheck

			'Now check that the landcover regions haven't changed
			If Geometry.NValueLayer IsNot Nothing Then
				' The current calibration regions are hashed and compared byte for byte with the
				' hash stored at the last build; a missing stored hash counts as changed.
				Dim currentCalibRegionHash As New Utilities.Hash()
				Geometry.LandCoverRegions.MD5HashAppend(currentCalibRegionHash)
				Dim currentCalibRegionHashBytes = currentCalibRegionHash.HashBytes()
				Dim ppLandCoverCalibrationHash As Byte() = Nothing
				hr.TryReadAttribute(meshGroup, "Property Tables LC Hash", ppLandCoverCalibrationHash)
				If ppLandCoverCalibrationHash.IsNullOrEmpty Then Return New PropertyTablesState(TablesStatus.OutOfDate, "Manning's n calibration regions have been added or changed.")
				If Not Utilities.Hash.HashEquals(ppLandCoverCalibrationHash, currentCalibRegionHashBytes) Then
					Return New PropertyTablesState(TablesStatus.OutOfDate, "Manning's n calibration regions have changed.")
				End If
			End If

			'Now check that infiltration override regions haven't changed
			If Geometry.InfiltrationLayer IsNot Nothing Then
				' The same hash comparison is made for infiltration override regions, but only
				' when an infiltration layer is present.
				Dim currInfiltrationRegionHash As New Utilities.Hash()
				Geometry.InfiltrationOverrideRegions.MD5HashAppend(currInfiltrationRegionHash)
				Dim currentInfiltrationRegionHashBytes = currInfiltrationRegionHash.HashBytes()
				Dim ppInfiltrationCalibrationHash As Byte() = Nothing
				hr.TryReadAttribute(meshGroup, "Infiltration Override Table Hash", ppInfiltrationCalibrationHash)
				If ppInfiltrationCalibrationHash.IsNullOrEmpty Then Return New PropertyTablesState(TablesStatus.OutOfDate, "Infiltration calibration regions have been added or changed.")
				If Not Utilities.Hash.HashEquals(ppInfiltrationCalibrationHash, currentInfiltrationRegionHashBytes) Then
					Return New PropertyTablesState(TablesStatus.OutOfDate, "Infiltration calibration regions have changed.")
				End If
			End If


			Return New PropertyTablesState(TablesStatus.Good, "Mesh property tables are current.")
		End Using

	End Function

	''' <summary>
	''' Builds attribute names of the form "&lt;prefix&gt; Filename" and "&lt;prefix&gt; File Date",
	''' the same pattern as the Terrain attributes stamped by CreatePropertyTables.
	''' </summary>
	Private Shared Function FileNameAttribute(prefix As String) As String
		Return prefix & " Filename"
	End Function
	Private Shared Function FileDateModifiedAttribute(prefix As String) As String
		Return prefix & " File Date"
	End Function
	''' <summary>
	''' Compares a current association with the copy saved in the mesh group. A change of file is
	''' OutOfDate, and a change of last-modified string is OutOfDate. Missing source files are
	''' tolerated as Good. Losing an association that tables were built with is OutOfDate, and a set
	''' association that resolves to no layer is FatalError.
	''' </summary>
	Private Function CheckGeometryAssociation(hr As H5Reader, meshgroup As String, geomAssociation As GeometryAssociation, friendlyLayerName As String) As PropertyTablesState
		Dim savedAssociation As New GeometryAssociation(geomAssociation.AssociationName, hr.Filename, Nothing)
		savedAssociation.LoadAssociation(hr, meshgroup, True)

		If geomAssociation.HasAssociation Then
			Dim layer As Layer = geomAssociation.Layer
			If layer Is Nothing Then Return New PropertyTablesState(TablesStatus.FatalError, $"Association for {friendlyLayerName} failed to resolve to a layer.")
			' File paths are compared as absolute paths, so a relative path stored from another
			' folder still matches the same file.
			If Not geomAssociation.AbsoluteFilename().RoughlyEquals(savedAssociation.AbsoluteFilename()) Then Return New PropertyTablesState(TablesStatus.OutOfDate, $"Associated {friendlyLayerName} has changed from {savedAssociation.RelativeFilename.InDoubleQuotes()} to {geomAssociation.RelativeFilename.InDoubleQuotes}")
			If layer.AllSourceFilesExist() Then

				Dim lcLayerModifiedDate As String = layer.DateLastModifiedString()
				Dim savedLayerModifiedDate As String = savedAssociation.SavedLayerDateModifiedString
				If lcLayerModifiedDate = savedLayerModifiedDate Then
					'Not modified continue
					Return New PropertyTablesState(TablesStatus.Good, "Mesh property tables are current.")
				Else
					Return New PropertyTablesState(TablesStatus.OutOfDate, $"Associated {friendlyLayerName} layer has been updated ({savedLayerModifiedDate} -> {lcLayerModifiedDate})")
				End If

			Else
				' Missing files cannot prove the tables stale, so this case does not block use of
				' existing tables.
				Return New PropertyTablesState(TablesStatus.Good, $"Some {friendlyLayerName} files are missing. Current property tables are not verifiably out of date, continuing.")
			End If
		Else
			If savedAssociation.HasAssociation Then
				Return New PropertyTablesState(TablesStatus.OutOfDate, $"Property tables were previously computed with a {friendlyLayerName}, but the current geometry isn't associated with one.")
			Else
				Return New PropertyTablesState(TablesStatus.Good, $"Mesh property tables do not have an association for a {friendlyLayerName}")
			End If
		End If

	End Function

	''' <summary>
	''' Maps the reporting type to a progress reporter and delegates. PopupWindow throws
	''' NotImplementedException, and None keeps the silent reporter set above.
	''' </summary>
	Private Function CreatePropertyTables(meshIdx As Integer, progressType As ProgressReportingType, Optional simpleTables As Boolean = False) As Boolean
		Dim meshName As String = GetFeatureName(meshIdx)

		Dim reporter As Utility.Progress.ProgressReporter = Utility.Progress.ProgressReporter.None()

		Select Case progressType
			Case ProgressReportingType.ConsoleWriteline
				reporter = Utility.Progress.ProgressReporter.ConsoleWrite(True)
			Case ProgressReportingType.None
			Case ProgressReportingType.SharedDataReportMessage
				reporter = Utility.Progress.ProgressReporter.None
			Case ProgressReportingType.PopupWindow
				Throw New NotImplementedException()
		End Select

		Return CreatePropertyTables(meshIdx, reporter, simpleTables)
	End Function


	''' <summary>
	''' Builds the property tables for one mesh directly in the geometry HDF, in four stages: face
	''' profiles from the terrain, land-cover n and classification data, face area–elevation tables,
	''' and cell volume–elevation tables from resampled terrain. It then writes cell minimum
	''' elevations and stamps the terrain and tolerances that the freshness checks read back. It
	''' returns False, with an error reported, when a stage fails.
	''' </summary>
	Public Function CreatePropertyTables(meshIdx As Integer, Optional reporter As Utility.Progress.ProgressReporter = Nothing, Optional simpleTables As Boolean = False) As Boolean
		Dim meshName As String = GetFeatureName(meshIdx)
		Dim origMesh As MeshFV2D = Me.Mesh(meshIdx)

		If reporter Is Nothing Then reporter = Utility.Progress.ProgressReporter.None

		Dim terrain = Geometry.Terrain
		Dim lcAssociation = Geometry.NValueLayer 'in the future, this could be one of any number of vegetation layers.
		Dim infiltrationAssociation = Geometry.InfiltrationLayer
		Dim psoilAssociation = Geometry.SedimentSoilsLayer

		H5Assist.VB.H5Reader.SetLogging(False)

		' The tolerances are captured once so that the values used in the build are exactly those
		' stamped on the group at the end.
		Dim CellVolTol As Single = GetFilterTolCellVol(meshIdx)
		Dim CellMaxAreaFrac As Single = GetFilterCellMinAreaFrac(meshIdx)
		Dim FaceProfileTol As Single = GetFilterTolFaceProfile(meshIdx)
		Dim FaceElevAreaTol As Single = GetFilterTolFaceElevArea(meshIdx)
		Dim FaceAreaConveyanceRatioTol As Single = GetFaceAreaConveyanceRatioTol(meshIdx)
		Dim faceLaminarDepth As Single = GetFaceLaminarDepth(meshIdx)

		Dim sw As Stopwatch
		Using hw As New H5Writer(Me.SourceFilename)
			Dim meshGroup As String = MeshFV2D.MakeMeshGroupName(meshName)
			' Stale land-cover and infiltration stamps are removed first. If the build stops
			' early, the missing LC hash then makes CheckPropertyTablesVerifiableStates report the
			' tables out of date whenever an n layer is present.
			hw.DeleteAttribute(meshGroup, "Land Cover Filename")
			hw.DeleteAttribute(meshGroup, "Land Cover File Date")
			hw.DeleteAttribute(meshGroup, "Property Tables LC Hash")
			hw.DeleteAttribute(meshGroup, "Infiltration Filename")
			hw.DeleteAttribute(meshGroup, "Infiltration File Date")

			' An unset n (NaN) falls back to 0.06. This value fills the face and cell n arrays and
			' is also stamped as the mesh's n.
			Dim faceProfileMannDefault As Single = GetManningsN(meshIdx)
			If Single.IsNaN(faceProfileMannDefault) Then faceProfileMannDefault = DefaultMannValue

			Dim computeFaceProfileStopwatch = New Stopwatch()
			Dim createFaceTableStopwatch = New Stopwatch()
			Dim rasterM_ResampleTimer As New Stopwatch()
			Dim createCellTasksStopwatch As New Stopwatch()

			sw = Stopwatch.StartNew()

			computeFaceProfileStopwatch.Start()
			reporter.ReportMessage("Processing 2D Face Profiles (1/4)")
			reporter.ReportProgress(0)
			' Yields one terrain profile per face, indexed like origMesh.Faces; the face stage
			' below reads them by index.
			Dim faceInternalProfiles = origMesh.ComputeFaceProfiles(terrain, FaceProfileTol, reporter)
			computeFaceProfileStopwatch.Stop()
			reporter.ReportProgress(100)

			' Both arrays start at the default n, so they keep it when no land-cover layer is
			' associated or a sample has no value.
			Dim faceMannN(origMesh.Faces.Count - 1) As Single
			Utility.Buffers.ArraySetAllVB(faceMannN, faceProfileMannDefault)
			Dim cellCenterMannN(origMesh.CellCount - 1) As Single
			Utility.Buffers.ArraySetAllVB(cellCenterMannN, faceProfileMannDefault)

			reporter.ReportMessage("Processing 2D Manning's n layer (2/4)")
			' Each processing step aborts the build on failure. The classification steps replace
			' their groups on each run, and the land-cover step fills the n arrays used by the
			' face and cell writers.
			If Not ProcessLandCoverPropertyTables(hw, origMesh, meshGroup, faceMannN, cellCenterMannN, faceProfileMannDefault, Geometry.NValueAssociation, reporter) Then Return False
			If Not ProcessClassificationPropertyTables(hw, Geometry.InfiltrationAssociation, origMesh, meshGroup, Geometry.InfiltrationResampler, reporter, Nothing) Then Return False
			If Not ProcessClassificationPropertyTables(hw, Geometry.PercentImperviousAssociation, origMesh, meshGroup, Geometry.PercentImperviousResampler, reporter, {"Percent Impervious"}) Then Return False
			If Not ProcessClassificationPropertyTables(hw, Geometry.SedimentSoilsAssociation, origMesh, meshGroup, Geometry.SedimentSoilsResampler, reporter, Nothing) Then Return False

			'store infiltration calibration override hash
			Dim infiltrationOverrideTableHash As New Utilities.Hash()
			Geometry.InfiltrationOverrideRegions.MD5HashAppend(infiltrationOverrideTableHash)
			hw.WriteAttribute(meshGroup, "Infiltration Override Table Hash", infiltrationOverrideTableHash.HashBytes())

			createFaceTableStopwatch.Start()
			reporter.ReportMessage("Processing 2D Face Tables (3/4)")
			reporter.ReportProgress(0)

			' The info dataset holds one (start, count) row per face pointing into the values
			' dataset. The values dataset starts empty and grows by one row per table point with
			' columns Z, Area, Wetted Perimeter and n. ReadTable depends on this layout.
			Using faceInternalValuesIdxWriter As New HDFBufferedWriter(Of Integer)(hw, $"{meshGroup}/Faces Area Elevation Info", origMesh.Faces.Count, 2, "Face", "Starting Index", "Count"),
				faceInternalValuesWriter As New HDFBufferedWriter(Of Single)(hw, $"{meshGroup}/Faces Area Elevation Values", 0, 4, "row", "Z", "Area", "Wetted Perimeter", $"{sManningsN}"),
				faceMinElevationWriter As New HDFBufferedWriter(Of Single)(hw, $"{meshGroup}/Faces Minimum Elevation", origMesh.Faces.Count, 1, "Face", "Minimum Elevation"),
				faceLowElevCentroidWriter As New HDFBufferedWriter(Of Single)(hw, $"{meshGroup}/Faces Low Elevation Centroid", origMesh.Faces.Count, 1, "Face", "Centroid station for bottom 5% of the face area")

				' ProgressMod gives a stride so progress is reported periodically rather than for
				' every face.
				Dim faceCount As Integer = Utilities.Math.ProgressMod(origMesh.Faces.Count)
				For fidx As Integer = 0 To origMesh.Faces.Count - 1
					If (fidx Mod faceCount) = 0 Then
						reporter.ReportProgress(CInt(100 * fidx / origMesh.Faces.Count))
					End If
					Dim face = origMesh.Faces(fidx)
					Dim faceInternalProfile As Profile = faceInternalProfiles(fidx)
					faceInternalProfiles(fidx) = Nothing 'Release this so we don't have so many perimeters in memory at once 
					' An empty profile means the terrain does not reach this face. The remaining
					' faces are scanned so that the error lists every uncovered face, then the
					' build stops.
					If faceInternalProfile.Count = 0 Then
						Dim unupdatedFaceIdxs As New System.Text.StringBuilder()
						unupdatedFaceIdxs.Append(fidx.ToString)
						' Faces after fidx have not been released yet, so their profiles can still
						' be checked for Count.
						For remainingFaceIdx As Integer = fidx + 1 To origMesh.Faces.Count - 1

							If faceInternalProfiles(remainingFaceIdx).Count = 0 Then
								unupdatedFaceIdxs.Append(", ")
								unupdatedFaceIdxs.Append(remainingFaceIdx.ToString)
							End If
						Next

						reporter.ReportError($"Unable to compute face tables. The terrain associated with this geometry does not completely cover the 2D Flow Area '{meshName}'. See face(s) #({unupdatedFaceIdxs.ToString})")
						Return False
					End If

					' Turns the face profile into elevation, area and wetted perimeter rows,
					' thinned by the face elevation-area, conveyance ratio and laminar depth
					' tolerances.
					Dim faceProfileHydraulicTable = New ProfileHydraulicPropertiesTable(faceInternalProfile,
								FaceElevAreaTol,
								FaceAreaConveyanceRatioTol, faceLaminarDepth,
								False)
					' Station of the centroid of the lowest 5% of the face's flow area.
					Dim lowCentroid = faceProfileHydraulicTable.ComputeCentroidAtArea(0.05)
					faceLowElevCentroidWriter.AddRow(lowCentroid)
					' The first hydraulic row's elevation becomes the face minimum. The cell stage
					' later reads it to lower cell tables that start above their lowest face.
					face.MinimumElevation = faceProfileHydraulicTable.HydrProp.First.Elevation
					faceMinElevationWriter.AddRow(face.MinimumElevation)

					' The start index is the number of value rows already written, so each face's
					' rows form one contiguous block.
					faceInternalValuesIdxWriter.AddRow(faceInternalValuesWriter.RowsWritten, faceProfileHydraulicTable.HydrProp.Count)

					For Each internalValue In faceProfileHydraulicTable.HydrProp
						faceInternalValuesWriter.AddRow(internalValue.Elevation, internalValue.Area, internalValue.WettedPerimeter, faceMannN(fidx))
					Next

					' The face minimum is stored both on the face object and in the mesh.
					origMesh.SetFaceMinElevation(fidx, face.MinimumElevation)
				Next
			End Using

			' Dropping the profile array before the cell stage lets the collector free the face
			' profiles.
			faceInternalProfiles = Nothing
			System.GC.Collect()

			createFaceTableStopwatch.Stop()

			reporter.ReportProgress(100)
			reporter.ReportMessage("Processing 2D Cells (4/4)")
			reporter.ReportProgress(0)

			' These buffers are reused for every cell; 10000 matches the pixel budget passed to
			' ComputeRasterM, and the visited mask is cleared per cell.
			Dim cellPointElevs As Single() = New Single(10000 - 1) {}
			Dim cellPointElevVisited As Boolean() = New Boolean(10000 - 1) {} 'Used for marking info in rasterization. better to declare once here and reset

			Dim cellIndexList As List(Of SegmentM) = Nothing

			' A 256-bin histogram reset to each cell's elevation range gathers area by elevation.
			Dim ht As New Histogram(256)

			Dim xxy As New Point2DCollection()
			Dim profilePoints As New Point2DCollection()
			' Every terrain raster file is opened once up front and reused for all cells. A
			' missing file disposes those already opened and throws before the Try, so that
			' exception leaves this method.
			Using terrainHDF As New H5Reader(terrain.SourceFilename)
				Dim tiffMap As New Dictionary(Of String, TiffBinaryReader.TiffFile)

				For i = 0 To terrain.RasterFileCount - 1
					Dim filename = terrain(i)
					If Not File.Exists(filename) Then
						tiffMap.DisposeAll()
						Throw New Exception($"Error resampling terrain. File '{filename}' does not exist.")
					End If
					tiffMap.Add(filename, New TiffBinaryReader.TiffFile(filename, Nothing))
				Next

				Try
					' The cell writers follow the face layout: an info row (start, count) per
					' cell, values rows of (Elevation, Volume), one surface area per cell, and one
					' centre n per cell.
					Using cellInternalValueIdxWriter As New HDFBufferedWriter(Of Integer)(hw, $"{meshGroup}/Cells Volume Elevation Info",
																						  origMesh.CellCount, 2, "Cell", "Starting Index", "Count"),
						cellInternalValueWriter As New HDFBufferedWriter(Of Single)(hw, $"{meshGroup}/Cells Volume Elevation Values", 0, 2, "row", "Elevation", "Volume"),
						cellAreaWriter As New HDFBufferedWriter(Of Single)(hw, $"{meshGroup}/Cells Surface Area", origMesh.CellCount, 1, "Cell", "Surface Area"),
						cellMannWriter As New HDFBufferedWriter(Of Single)(hw, $"{meshGroup}/Cells Center Manning's n", origMesh.CellCount, 1, "Cell", "Index")
						Dim createCellTimer As New Stopwatch

						Dim cellIndicesCount As Integer = Utilities.Math.ProgressMod(origMesh.CellCount)
						For cellIdx = 0 To origMesh.CellCount - 1
							If (cellIdx Mod cellIndicesCount) = 0 Then reporter.ReportProgress(CInt(100 * cellIdx / origMesh.CellCount))

							Dim cell = origMesh.Cell(cellIdx)

							Dim cellPG = origMesh.CellPolygon(cellIdx)
							Dim cellArea = cellPG.Area

							profilePoints.Clear()

							' Only cells with more than one face get a table; all others get an
							' empty table and a NaN minimum.
							If cell.Faces.Count > 1 Then

								createCellTasksStopwatch.Start()
								Array.Clear(cellPointElevVisited, 0, cellPointElevVisited.Count) 'array clear uses a block memory clear. Should be faster than looping and setting an array val.
								' Builds a raster of at most 10000 pixels over the cell's bounding
								' box; the terrain is resampled into cellPointElevs and the
								' polygon mask into cellPointElevVisited.
								Dim cellRasterM As RasterM = RasterM.ComputeRasterM(10000, cellPG.MaxX, cellPG.MinX, cellPG.MaxY, cellPG.MinY)
								createCellTasksStopwatch.Stop()
								rasterM_ResampleTimer.Start()
								terrain.Resample(cellRasterM, cellPointElevs, cellIndexList, terrainHDF.Filename, tiffMap)
								rasterM_ResampleTimer.Stop()

								createCellTasksStopwatch.Start()
								createCellTimer.Start()
								cellPG.Rasterize(cellRasterM, cellPointElevVisited)
								createCellTimer.Stop()

								' Elevations of -9999 are no-data and skipped. When no pixel has
								' data, max and min keep their start values, so the flat branch
								' below runs with min equal to Single.MaxValue.
								Dim max As Single = Single.MinValue
								Dim min As Single = Single.MaxValue
								For maskIdx As Integer = 0 To cellRasterM.Cols * cellRasterM.Rows - 1
									If cellPointElevVisited(maskIdx) Then
										Dim z As Single = cellPointElevs(maskIdx)
										If z = -9999 Then Continue For
										If z > max Then max = z
										If z < min Then min = z
									End If
								Next

								' Runs of equal consecutive elevations are merged before each
								' AddArea call. The first call, with last at Single.MinValue and a
								' count of 0, adds zero area.
								If max > min Then

									ht.Reset(min, max)
									Dim cellPixelArea As Double = cellRasterM.CellSize * cellRasterM.CellSize
									Dim last As Single = Single.MinValue
									Dim lastCount As Integer = 0
									For i = 0 To cellRasterM.Cols * cellRasterM.Rows - 1
										Dim z As Single = cellPointElevs(i)
										If cellPointElevVisited(i) AndAlso z <> -9999 Then
											If z = last Then
												lastCount += 1
											Else
												ht.AddArea(last, cellPixelArea * lastCount)

												last = z
												lastCount = 1
											End If
										End If
									Next
									ht.AddArea(last, cellPixelArea * lastCount)

									' xxy receives cumulative points; the code below treats X as
									' the area reached at elevation Y.
									ht.ComputeCumulativeValues(xxy)

									' Rescales X so that the last point equals the exact polygon
									' area. For example, 950 pixel units against a 1000 polygon
									' area scales every X by about 1.053.
									Dim ratioX As Single = CSng(cellArea / xxy.Last.X)
									xxy.RatioX(ratioX)

									profilePoints.Clear()
									profilePoints.Add(0F, min)

									Dim volume As Single = 0
									' Trapezoid integration: each step adds the elevation rise
									' times the mean of the two areas. For example, areas 0 and 40
									' over 100.0→100.5 add 0.5 × 20 = 10 to the volume.
									For i = 1 To xxy.Count - 1
										Dim dpth As Single = CSng(0.5 * (xxy(i - 1).X + xxy(i).X))
										Dim delta As Single = xxy(i).Y - xxy(i - 1).Y
										volume += delta * dpth
										profilePoints.Add(volume, xxy(i).Y)
									Next

									' Thins the (volume, elevation) curve with the cell volume
									' tolerance; 0 turns thinning off.
									If CellVolTol > 0 Then
										profilePoints = profilePoints.Filter(CellVolTol, Nothing)
									End If

									' The minimum-area filter looks for the first row where volume
									' ÷ (depth above the first point) exceeds cellArea × fraction.
									' It replaces the curve below that row with the intersection
									' of that row's segment and the line volume = depth ×
									' desiredArea.
									If CellMaxAreaFrac > 0 Then
										Dim desiredArea = cellArea * CellMaxAreaFrac

										For row As Integer = 1 To profilePoints.Count - 1
											' Example: cellArea 2000 and fraction 0.01 give
											' desiredArea 20. With points (0,100), (5,100.5) and
											' (30,101), row 1 gives 5/0.5 = 10, which does not
											' pass; row 2 gives 30/1 = 30, so row = 2.
											If profilePoints(row).X / (profilePoints(row).Y - profilePoints(0).Y) > desiredArea Then
												If row = 1 Then
													'Fail first point case (again)... Nothing to interpolate between.
													Exit For
												End If
												Dim seg1 = New SegmentM(CDbl(profilePoints(row - 1).X), CDbl(profilePoints(row - 1).Y), CDbl(profilePoints(row).X), CDbl(profilePoints(row).Y))
												' seg2 runs from (0, z0) to (depth × desiredArea,
												' z_row). Continuing the example, it meets seg1 at
												' about (13.33, 100.667), checked within 0.01.
												Dim seg2 = New SegmentM(0, profilePoints(0).Y, (profilePoints(row).Y - profilePoints(0).Y) * desiredArea, profilePoints(row).Y)
												Dim intX As Double, IntY As Double
												If Not seg1.Intersects(seg2, intX, IntY, 0.01) Then Exit For

												'Keep a minimum of 3 points always.
												If row > 2 Then profilePoints.RemoveRange(1, row - 2)

												' After RemoveRange the list is the first point, the
												' old row-1 point and the old row point. The old
												' row-1 point is replaced by the intersection only
												' if the next point lies more than CellVolTol above
												' it; in the example 101 − 100.667 = 0.333, so it is
												' replaced.
												If profilePoints(2).Y - IntY > CellVolTol Then 'Only move the point if it will be outside of the cellVol filter
													profilePoints(1) = New Point2D(CSng(intX), CSng(IntY))
													Exit For
												End If

												' Otherwise the old row-1 point is dropped, leaving
												' the first point directly followed by the old row
												' point.
												profilePoints.RemoveAt(1)
												Exit For
											End If
										Next

									End If

								Else
									'Max==Min
									profilePoints.Clear()
									' A flat cell, or one with no data, gets a one-point table at
									' (0, min).
									profilePoints.Add(0F, min)
								End If

								If profilePoints.Count > 0 Then

									' If any face of the cell is lower than the table's first
									' elevation, the first point is lowered to it. For example, a
									' table starting at 100.2 with a face minimum of 99.8 starts
									' at 99.8, and the volume stays 0.
									Dim lowestFaceZ As Single = Single.MaxValue
									For Each faceIndex As Integer In cell.Faces
										lowestFaceZ = Math.Min(lowestFaceZ, origMesh.Faces(faceIndex).MinimumElevation)
									Next

									If lowestFaceZ < profilePoints(0).Y Then
										profilePoints.AssignY(0, lowestFaceZ)
									End If

									' Simple tables replace the curve with a single point at the
									' mean elevation of the cell's data pixels.
									If simpleTables Then
										Dim avgElev As Double = 0
										Dim count As Integer = 0
										For i As Integer = 0 To cellRasterM.Cols * cellRasterM.Rows - 1
											If cellPointElevVisited(i) Then
												If cellPointElevs(i) <> -9999 Then
													avgElev += cellPointElevs(i)
													count += 1
												End If
											End If
										Next
										Dim avgCellElev = avgElev / count
										profilePoints.Clear()
										profilePoints.Add(0.0, avgCellElev)
									End If

								End If

								' The cell minimum is the first table elevation, or NaN for an
								' empty table; it is stored on the cell and the mesh and written
								' to Cells Minimum Elevation below.
								If profilePoints.Count > 0 Then
									cell.MinimumElevation = profilePoints(0).Y
								Else
									cell.MinimumElevation = Single.NaN
								End If
								createCellTasksStopwatch.Stop()
							Else
								cell.MinimumElevation = Single.NaN
								profilePoints.Clear()
							End If
							' Values are written as (Elevation, Volume), swapping the in-memory (X
							' = volume, Y = elevation) order; ReadCellVolumeTables swaps them
							' back.
							cellInternalValueIdxWriter.AddRow(cellInternalValueWriter.RowsWritten, profilePoints.Count)
							For Each ipoint In profilePoints
								cellInternalValueWriter.AddRow(ipoint.Y, ipoint.X)
							Next

							' Surface area is the exact polygon area, not the pixel-count area.
							cellAreaWriter.AddRow(CSng(cellArea))
							cellMannWriter.AddRow(cellCenterMannN(cellIdx))

							origMesh.SetCellMinElevation(cellIdx, cell.MinimumElevation)
						Next
					End Using

					' Simple tables rewrite the face datasets with one row per face. The Faces Low
					' Elevation Centroid dataset from the face stage is kept.
					If simpleTables Then
						Using faceInternalValuesIdxWriter As New HDFBufferedWriter(Of Integer)(hw, $"{meshGroup}/Faces Area Elevation Info", origMesh.Faces.Count, 2, "Face", "Starting Index", "Count"),
							faceInternalValuesWriter As New HDFBufferedWriter(Of Single)(hw, $"{meshGroup}/Faces Area Elevation Values", 0, 4, "row", "Z", "Area", "Wetted Perimeter", $"{sManningsN}"),
							faceMinElevationWriter As New HDFBufferedWriter(Of Single)(hw, $"{meshGroup}/Faces Minimum Elevation", origMesh.Faces.Count, 1, "Face", "Minimum Elevation")
							For fidx As Integer = 0 To origMesh.Faces.Count - 1
								Dim face As RasMapperLib.Mesh.Face = origMesh.Faces(fidx)
								'Do Minimum Elevation
								Dim minElev = face.MinimumElevation
								' The face minimum is raised to the higher of the two adjacent
								' cells' minimums, ignoring NaN cells.
								If Not Single.IsNaN(origMesh.Cell(face.cellA).MinimumElevation) Then minElev = Math.Max(minElev, origMesh.Cell(face.cellA).MinimumElevation)
								If Not Single.IsNaN(origMesh.Cell(face.cellB).MinimumElevation) Then minElev = Math.Max(minElev, origMesh.Cell(face.cellB).MinimumElevation)

								faceMinElevationWriter.AddRow(minElev)
								faceInternalValuesIdxWriter.AddRow(faceInternalValuesWriter.RowsWritten, 1)
								' The single face row has zero area, with the wetted perimeter set
								' to the face polyline length and the face's sampled n.
								faceInternalValuesWriter.AddRow(minElev, 0, CSng(origMesh.FacePolylineLength(fidx)), faceMannN(fidx))
							Next
						End Using
					End If
				Catch Ex As Exception
					' Any exception in the cell stage becomes a reported error and a False result;
					' the Finally below still closes the raster files.
					reporter.ReportError($"Property Tables error: {Ex.Message}")
					Return False
				Finally
					tiffMap.DisposeAll()
				End Try
			End Using


			reporter.ReportProgress(100)

			' Marks the mesh's cell minimum elevations as set before they are written out below.
			origMesh.CellMinimumElevationSet(True)
			Using cellMinElevationWriter As New HDFBufferedWriter(Of Single)(hw, CellMinimumDataset(meshGroup), origMesh.CellCount, 1, "Cell", "Minimum Elevation")
				For cellIdx = 0 To origMesh.CellCount - 1
					Dim cell = origMesh.Cell(cellIdx)
					cellMinElevationWriter.AddRow(cell.MinimumElevation)
				Next
			End Using
			sw.Stop()

			' These stamps are what CheckPropertyTablesVerifiableStates and
			' ShouldRecomputePropertiesFromFilterToleranceChanges compare against. They are
			' written last, so a build that stops early leaves no terrain stamp and reads as out
			' of date.
			hw.WriteAttribute(meshGroup, "Terrain Filename", Utilities.Path.MakeRelative(terrain.SourceFilename, SourceFilename))
			hw.WriteAttribute(meshGroup, "Terrain File Date", terrain.SourceFileDateString)

			' The tolerance stamps use the same names as the feature-table columns.
			hw.WriteAttribute(meshGroup, sCellVolumeTol, CellVolTol)
			hw.WriteAttribute(meshGroup, sCellMinAreaFraction, CellMaxAreaFrac)
			hw.WriteAttribute(meshGroup, sFaceLaminarDepth, faceLaminarDepth)
			hw.WriteAttribute(meshGroup, sFaceProfileTol, FaceProfileTol)
			hw.WriteAttribute(meshGroup, sFaceElevAreaTol, FaceElevAreaTol)
			hw.WriteAttribute(meshGroup, sFaceAreaConveyanceRatioTol, FaceAreaConveyanceRatioTol)
			hw.WriteAttribute(meshGroup, sManningsN, faceProfileMannDefault)

			' Records when the tables were last computed.
			Dim timeStamp As String = Utilities.DSS.ConvertToDSSDateTime(DateTime.Now)
			hw.WriteAttribute(meshGroup, "Property Tables Last Computed", timeStamp)
		End Using

		Return True

	End Function

	''' <summary>
	''' Samples the associated Manning's n raster at each face midpoint and cell point into the
	''' passed arrays. Unusable samples (-9999, NaN, Single.MaxValue) become the default n. On
	''' success it saves the association and a hash of the calibration regions in the mesh group for
	''' later freshness checks.
	''' </summary>
	Private Function ProcessLandCoverPropertyTables(hw As H5Writer, mesh As MeshFV2D, meshgroup As String, faceMannN As Single(), cellCenterMannN As Single(), defaultMannN As Single, lcAssociation As GeometryAssociation, reporter As Utility.Progress.ProgressReporter) As Boolean
		Dim lcLayer As LandCoverLayer = TryCast(lcAssociation.Layer, LandCoverLayer)
		' With no association the arrays keep their defaults and the step succeeds; an association
		' that fails to load is an error.
		If lcLayer Is Nothing Then
			If lcAssociation.HasAssociation Then
				reporter.ReportError($"Error loading n-value associated layer.")
				Return False
			Else
				reporter.ReportProgress(100)
				Return True
			End If
		End If
		If Not lcLayer.AllSourceFilesExist Then
			reporter.ReportError($"Land Cover (n-value) source files missing.")
			reporter.ReportProgress(100)
			Return False
		End If

		reporter.ReportProgress(0)

		Dim lcRegions = Me.Geometry.LandCoverRegions
		Dim mannFinalNLayer = Me.Geometry.LandCoverManningsN
		' Ensures the final land-cover n layer's data is current before sampling.
		mannFinalNLayer.EnsureCurrentData()

		Dim mannValueResampler = Me.Geometry.NValueResampler

		If mannValueResampler Is Nothing Then
			reporter.ReportError($"Could not load land-cover resampler for associated layer {lcLayer.SourceFilename.InDoubleQuotes}")
			Return False
		End If

		Dim h5Variables = mannValueResampler.BaseVariables
		' Finds the resampler variable whose name matches ManningsN; without it no n values can be
		' sampled.
		Dim mannVegTypeVarIdx As Integer = h5Variables.FirstIndexOf(Function(v) Geospatial.Rasters.Classifications.Classification.NameMatches(v.VariableName, "ManningsN"))
		If mannVegTypeVarIdx = -1 Then
			reporter.ReportError($"Could not load Manning's n information for associated layer {lcLayer.SourceFilename.InDoubleQuotes}")
			Return False
		End If

		' Faces are sampled at the midpoint of their segment, so the result index matches the face
		' index.
		Dim faceMidsidePnts As Geospatial.Vectors.Point() = New Geospatial.Vectors.Point(mesh.Faces.Count - 1) {}
		For i = 0 To mesh.Faces.Count - 1
			faceMidsidePnts(i) = Utilities.Converter.Convert(mesh.FaceSegment(i).MidPoint)
		Next
		Dim mannFaceValues As Single() = New Single(faceMidsidePnts.Length - 1) {}
		mannFaceValues = mannValueResampler.SamplePoints(faceMidsidePnts, mannVegTypeVarIdx)
		For i As Integer = 0 To faceMannN.Length - 1
			Dim mannV = mannFaceValues(i)
			If mannV = -9999 OrElse Single.IsNaN(mannV) OrElse mannV = Single.MaxValue Then
				faceMannN(i) = defaultMannN
			Else
				faceMannN(i) = mannV
			End If
		Next


		' The same sample array variable is reused for the cell points, which cover every cell
		' including virtual ones.
		Dim cellMidspointPnts = New Geospatial.Vectors.Point(mesh.CellCount - 1) {}
		For i = 0 To mesh.CellCount - 1
			cellMidspointPnts(i) = Utilities.Converter.Convert(mesh.Cell(i).Point)
		Next
		mannFaceValues = mannValueResampler.SamplePoints(cellMidspointPnts, mannVegTypeVarIdx)
		For i As Integer = 0 To cellCenterMannN.Length - 1
			Dim mannV = mannFaceValues(i)
			If mannV = -9999 OrElse Single.IsNaN(mannV) OrElse mannV = Single.MaxValue Then
				cellCenterMannN(i) = defaultMannN
			Else
				cellCenterMannN(i) = mannV
			End If
		Next
		' The saved association and hash are the stored side of CheckGeometryAssociation and the
		' LC hash comparison.
		lcAssociation.SaveAssociation(hw, meshgroup)

		Dim vegHash As New Utilities.Hash()
		lcRegions.MD5HashAppend(vegHash)
		hw.WriteAttribute(meshgroup, "Property Tables LC Hash", vegHash.HashBytes)

		reporter.ReportProgress(100)
		Return True

	End Function

	''' <summary>
	''' Writes one classification subgroup per association under the mesh group. It holds sampled
	''' parameter arrays for non-virtual cells and classification indices for cells and faces.
	''' Missing values in required parameters make the step fail.
	''' </summary>
	Private Shared Function ProcessClassificationPropertyTables(hw As H5Writer,
								 association As GeometryAssociation,
								 mesh As MeshFV2D,
								 meshgroup As String,
								 resampler As Geospatial.Rasters.Classifications.ParameterResampler,
								 reporter As Utility.Progress.ProgressReporter,
								 Optional desiredParameters As IList(Of String) = Nothing) As Boolean

		' A Nothing association leaves any existing subgroup in place; a defined but unset
		' association deletes it below and succeeds.
		If association Is Nothing Then
			Return True
		End If

		Dim classificationGroup As String = $"{meshgroup}/{association.AssociationName}"
		' The old subgroup is removed before anything else, so a dropped association leaves no
		' stale parameters behind.
		If hw.ExistsAsGroup(classificationGroup) Then hw.Delete(classificationGroup)

		If Not association.HasAssociation Then
			Return True
		End If

		' CType throws if the associated layer is not a LandCoverLayer; a Nothing layer simply
		' skips the step.
		Dim lcLayer As LandCoverLayer = CType(association.Layer, LandCoverLayer)
		If lcLayer Is Nothing Then Return True

		Dim desiredVariables As List(Of String) = Nothing
		' For the three infiltration types, desiredVariables holds the optional parameters (all
		' minus mandatory). Missing values in those are not reported as errors below.
		If lcLayer.LCType = LandCoverLayer.LandCoverType.InfiltrationSCSCurveNumber Then

			desiredVariables = Geospatial.Rasters.Classifications.ParameterNames.InfiltrationVariables.SCSCurveNumber.AllVariables.Except(
								Geospatial.Rasters.Classifications.ParameterNames.InfiltrationVariables.SCSCurveNumber.MandatoryVariables).ToList
		ElseIf lcLayer.LCType = LandCoverLayer.LandCoverType.InfiltrationGreenAmpt Then
			desiredVariables = Geospatial.Rasters.Classifications.ParameterNames.InfiltrationVariables.GreenAmpt.AllVariables.Except(
								Geospatial.Rasters.Classifications.ParameterNames.InfiltrationVariables.GreenAmpt.MandatoryVariablesBase).ToList

		ElseIf lcLayer.LCType = LandCoverLayer.LandCoverType.InfiltrationDeficitConstantLoss Then
			desiredVariables = Geospatial.Rasters.Classifications.ParameterNames.InfiltrationVariables.DeficitConstantLoss.AllVariables.Except(
								Geospatial.Rasters.Classifications.ParameterNames.InfiltrationVariables.DeficitConstantLoss.MandatoryVariables).ToList

		End If

		If Not lcLayer.AllSourceFilesExist Then
			reporter.ReportError($"Associated layer missing necessary files: {association.AbsoluteFilename}")
			Return False
		End If

		reporter.ReportMessage($"Processing {association.AssociationName} Data (2/4)")
		hw.CreateGroup(classificationGroup)

		If resampler Is Nothing Then
			reporter.ReportError($"Could not load data for associated layer {lcLayer.SourceFilename.InDoubleQuotes}. {association.AssociationName} parameters not written.")
			Return False
		End If
		' Only non-virtual cells are sampled, so parameter arrays are shorter than the full cell
		' count when virtual cells exist.
		Dim cellMidspointPnts As Geospatial.Vectors.Point() = New Geospatial.Vectors.Point(mesh.NonVirtualCellCount - 1) {}
		For i As Integer = 0 To mesh.NonVirtualCellCount - 1
			cellMidspointPnts(i) = Utilities.Converter.Convert(mesh.Cell(i).Point)
		Next
		Dim faceMidPnts As Geospatial.Vectors.Point() = New Geospatial.Vectors.Point(mesh.FaceCount - 1) {}
		For i As Integer = 0 To mesh.FaceCount - 1
			faceMidPnts(i) = Utilities.Converter.Convert(mesh.FaceSegment(i).MidPointXY())
		Next

		Dim cIdxs As Integer() = Nothing
		Dim fIdxs As Integer() = Nothing
		' Cells yield parameter values plus classification indices; for faces only the indices are
		' kept.
		Dim cellValues As Dictionary(Of String, Single()) = resampler.SamplePointsMapped(cellMidspointPnts, cIdxs)
		resampler.SamplePointsMapped(faceMidPnts, fIdxs)

		' When a parameter list is given (e.g. Percent Impervious), every other sampled parameter
		' is dropped, using the loose name match of RoughlyContains.
		If desiredParameters IsNot Nothing Then
			cellValues.RemoveWhere(Function(kvp) Not desiredParameters.RoughlyContains(kvp.Key))
		End If

		For Each kvp In cellValues
			hw.WriteArray(classificationGroup & "/" & kvp.Key, kvp.Value)
		Next
		hw.WriteArray(Of Integer)(classificationGroup & "/Cell Center Classifications", cIdxs)
		hw.WriteArray(Of Integer)(classificationGroup & "/Face Center Classifications", fIdxs)

		' For each parameter the scan stops after 10 no-data cells; the message then lists those
		' 10 followed by "...".
		Dim hasErr As Boolean = False
		For Each kvp In cellValues
			Dim badCellIdxs As New List(Of Integer)
			For cellIdx As Integer = 0 To mesh.NonVirtualCellCount - 1
				If kvp.Value(cellIdx) = -9999 Then
					badCellIdxs.Add(cellIdx)
				End If
				If badCellIdxs.Count = 10 Then Exit For
			Next

			If badCellIdxs.Count > 0 Then
				' Missing values count as errors only for parameters outside desiredVariables, or
				' for every parameter when desiredVariables is Nothing.
				If desiredVariables Is Nothing OrElse Not desiredVariables.Contains(kvp.Key) Then
					Dim badCells As String = String.Join(",", badCellIdxs)
					If badCellIdxs.Count = 10 Then badCells &= "..."
					reporter.ReportError($"Parameter {kvp.Key} has no value for these cells: {badCells.InParentheses}")
					hasErr = True
				End If
			End If
		Next

		If hasErr Then
			Return False
		Else
			' On success the layer properties are written, and the association is saved to both
			' the mesh group (read by CheckGeometryAssociation) and the subgroup.
			lcLayer.WritePropertiesIfExist(hw, classificationGroup & "/")
			association.SaveAssociation(hw, meshgroup)
			association.SaveAssociation(hw, classificationGroup)
			Return True
		End If

	End Function


#End Region

#Region "Static/Shared ReadMethods"

	Public Function MakeMeshGroupName(meshIdx As Integer) As String
		Return MakeMeshGroupName(GetFeatureName(meshIdx))
	End Function

	''' <summary>
	''' The HDF path of a mesh is the root group plus its feature name.
	''' </summary>
	Public Shared Function MakeMeshGroupName(meshname As String) As String
		Return HDFGroupName & "/" & meshname
	End Function

	Public Function ReadAverageCellElevation(meshIdx As Integer) As Single()
		Return ReadAverageCellElevation(GetFeatureName(meshIdx))
	End Function

	''' <summary>
	''' Averages the elevation breakpoints of each cell's volume table; this is the plain mean of
	''' table points, not area-weighted. Cells without a table give NaN.
	''' </summary>
	Public Function ReadAverageCellElevation(meshname As String) As Single()
		Dim cellTVTables As List(Of Point2DCollection) = ReadCellVolumeTables(meshname)
		Dim retVals(cellTVTables.Count - 1) As Single
		For cellIDX As Integer = 0 To cellTVTables.Count - 1
			Dim pcoll As Point2DCollection = cellTVTables(cellIDX)
			If pcoll Is Nothing OrElse pcoll.Count = 0 Then
				retVals(cellIDX) = Single.NaN
			ElseIf pcoll.Count = 1 Then
				retVals(cellIDX) = pcoll.First.Y
			Else
				retVals(cellIDX) = pcoll.Average(Function(p2D) p2D.Y)
			End If
		Next
		Return retVals
	End Function

	''' <summary>
	''' Returns Nothing when the dataset is absent; with indices it returns only those cells, in the
	''' order given.
	''' </summary>
	Public Function ReadCellSurfaceArea(h5r As H5Reader, meshName As String, Optional cellIndexes As Integer() = Nothing) As Single()
		Dim surfaceAreaArray As Single() = Nothing

		Dim cellSurfaceAreaPath As String = $"Geometry/2D Flow Areas/{meshName}" & "/Cells Surface Area"
		If Not h5r.ExistsAsDataset(cellSurfaceAreaPath) Then
			Return Nothing
		End If
		h5r.ReadDataset(cellSurfaceAreaPath, surfaceAreaArray)
		If cellIndexes IsNot Nothing Then
			Dim returnableSA(cellIndexes.Length - 1) As Single
			Dim i As Integer = 0
			For idx = 0 To cellIndexes.Length - 1
				returnableSA(i) = surfaceAreaArray(cellIndexes(idx))
				i += 1
			Next
			Return returnableSA
		End If

		Return surfaceAreaArray
	End Function
	Public Function ReadCellVolumeTables(meshIdx As Integer, Optional cellIndexes() As Integer = Nothing) As List(Of Point2DCollection)
		Return ReadCellVolumeTables(GetFeatureName(meshIdx), cellIndexes)
	End Function

	''' <summary>
	''' Cell tables come back with X = volume (column 1) and Y = elevation (column 0).
	''' </summary>
	Public Function ReadCellVolumeTables(meshName As String, Optional cellIndexes() As Integer = Nothing) As List(Of Point2DCollection)
		Return ReadTable(meshName, "Cells Volume Elevation", 1, 0, cellIndexes)
	End Function

	Public Function ReadCellVolumeTables(h5r As H5Reader, meshIdx As Integer, Optional cellIndexes As Integer() = Nothing) As List(Of Point2DCollection)
		Return ReadCellVolumeTables(h5r, GetFeatureName(meshIdx), cellIndexes)
	End Function

	Public Function ReadCellVolumeTables(h5r As H5Reader, meshName As String, Optional cellIndexes() As Integer = Nothing) As List(Of Point2DCollection)
		Return ReadTable(h5r, meshName, "Cells Volume Elevation", 1, 0, cellIndexes)
	End Function

	''' <summary>
	''' Face tables share one values dataset (Z, Area, Wetted Perimeter, n); the column index picks
	''' area (1), wetted perimeter (2) or n (3) as X, always against Z as Y.
	''' </summary>
	Public Function ReadFaceAreaTables(h5r As H5Reader, meshIdx As Integer, Optional faceIndexes As Integer() = Nothing) As List(Of Point2DCollection)
		Return ReadTable(h5r, GetFeatureName(meshIdx), "Faces Area Elevation", 1, 0, faceIndexes)
	End Function

	Public Function ReadFaceAreaTables(meshIdx As Integer, Optional faceIndexes() As Integer = Nothing) As List(Of Point2DCollection)
		Return ReadFaceAreaTables(GetFeatureName(meshIdx), faceIndexes)
	End Function

	Public Function ReadFaceAreaTables(meshName As String, Optional faceIndexes() As Integer = Nothing) As List(Of Point2DCollection)
		Return ReadTable(meshName, "Faces Area Elevation", 1, 0, faceIndexes)
	End Function

	Public Function ReadFacePerimeterTables(h5r As H5Reader, meshIdx As Integer, Optional faceIndexes() As Integer = Nothing) As List(Of Point2DCollection)
		Return ReadTable(h5r, GetFeatureName(meshIdx), "Faces Area Elevation", 2, 0, faceIndexes)
	End Function
	Public Function ReadFacePerimeterTables(meshIdx As Integer, Optional faceIndexes() As Integer = Nothing) As List(Of Point2DCollection)
		Return ReadFacePerimeterTables(GetFeatureName(meshIdx), faceIndexes)
	End Function

	Public Function ReadFacePerimeterTables(meshName As String, Optional faceIndexes() As Integer = Nothing) As List(Of Point2DCollection)
		Return ReadTable(meshName, "Faces Area Elevation", 2, 0, faceIndexes)
	End Function

	''' <summary>
	''' Every row of a face table carries the same n, so the first point's X is the face's n.
	''' </summary>
	Public Function ReadFaceMannValues(h5r As H5Reader, meshIdx As Integer, Optional faceIndexes As Integer() = Nothing) As Single()
		Dim faceMannTables = ReadTable(h5r, GetFeatureName(meshIdx), "Faces Area Elevation", 3, 0, faceIndexes)
		Return faceMannTables.Select(Function(col) col.First.X).ToArray()
	End Function

	Public Function ReadFaceMannValues(meshIdx As Integer, Optional faceIndexes As Integer() = Nothing) As Single()
		Return ReadFaceMannValues(GetFeatureName(meshIdx), faceIndexes)
	End Function
	Public Function ReadFaceMannValues(meshName As String, Optional faceIndexes As Integer() = Nothing) As Single()
		Dim faceMannTables = ReadFaceManningsNTables(meshName, faceIndexes)
		Return faceMannTables.Select(Function(col) col.First.X).ToArray()
	End Function

	Public Function ReadFaceManningsNTables(meshIdx As Integer, Optional faceIndexes As Integer() = Nothing) As List(Of Point2DCollection)
		Return ReadFaceManningsNTables(GetFeatureName(meshIdx), faceIndexes)
	End Function

	Public Function ReadFaceManningsNTables(meshName As String, Optional faceIndexes As Integer() = Nothing) As List(Of Point2DCollection)
		Dim faceMannTables = ReadTable(meshName, "Faces Area Elevation", 3, 0, faceIndexes)
		Return faceMannTables
	End Function


	Public Function ReadFaceConveyanceTables(meshIdx As Integer, Optional faceIndexes As Integer() = Nothing) As List(Of Point2DCollection)
		Return ReadFaceConveyanceTables(GetFeatureName(meshIdx), faceIndexes)
	End Function

	''' <summary>
	''' Builds conveyance K = c/n × A × R^(2/3) with R = A/P for each face row, where c is 1.486 in
	''' English units and 1 otherwise. For example, metric A = 10, P = 5 and n = 0.05 give 20 × 10 ×
	''' 1.587 ≈ 317.5. Rows with P = 0 get 0.
	''' </summary>
	Public Function ReadFaceConveyanceTables(meshName As String, Optional faceIndexes As Integer() = Nothing) As List(Of Point2DCollection)
		If String.IsNullOrEmpty(meshName) Then Return Nothing
		Dim faceAreaTables As List(Of Point2DCollection) = ReadFaceAreaTables(meshName, faceIndexes)

		Dim faceWetPerimTables As List(Of Point2DCollection) = ReadFacePerimeterTables(meshName, faceIndexes)
		Dim faceMannTables As List(Of Point2DCollection) = ReadFaceManningsNTables(meshName, faceIndexes)

		Dim faceConveyanceTables As List(Of Point2DCollection) = New List(Of Point2DCollection)(faceAreaTables.Count)
		For row = 0 To faceAreaTables.Count - 1
			faceConveyanceTables.Add(New Point2DCollection())
			For col = 0 To faceAreaTables(row).Count - 1
				Dim fact As Single
				If SharedData.Units = UnitSystem.English Then
					fact = 1.486
				Else ' Metric uses m3/s
					fact = 1
				End If
				Dim z = faceMannTables(row)(col).Y
				Dim mann = faceMannTables(row)(col).X
				Dim a = faceAreaTables(row)(col).X
				Dim pwet = faceWetPerimTables(row)(col).X
				Dim r = a / pwet
				If pwet > 0 Then
					fact = fact / mann * a * (r ^ (2 / 3))
				Else
					fact = 0
				End If
				faceConveyanceTables(row).Add(fact, z)
			Next
		Next

		Return faceConveyanceTables
	End Function


	''' <summary>
	''' Returns Nothing when the geometry file does not exist; otherwise it opens the file just for
	''' this read.
	''' </summary>
	Private Function ReadTable(meshName As String, groupPrefix As String, xcol As Integer, ycol As Integer, Optional cellIndexes() As Integer = Nothing) As List(Of Point2DCollection)
		If IO.File.Exists(SourceFilename) = False Then Return Nothing

		Using h5r As New H5Reader(SourceFilename)
			Return ReadTable(h5r, meshName, groupPrefix, xcol, ycol, cellIndexes)
		End Using
	End Function

	''' <summary>
	''' Rebuilds per-element tables from an info dataset of (start, count) rows and a values
	''' dataset. The result has one entry per element, with Nothing for elements with count 0, so
	''' list positions stay aligned with element indices. With indices given, only those elements
	''' are read, one row range each.
	''' </summary>
	Private Function ReadTable(hr As H5Reader, meshName As String, groupPrefix As String, xcol As Integer, ycol As Integer, Optional cellIndexes() As Integer = Nothing) As List(Of Point2DCollection)
		Dim meshHDFGroupName As String = $"Geometry/2D Flow Areas/{meshName}"
		Dim tableInfoPath As String = meshHDFGroupName & "/" & groupPrefix & " Info"
		Dim tableValuesPath As String = meshHDFGroupName & "/" & groupPrefix & " Values"
		If Not hr.ExistsAsGroup(meshHDFGroupName) Then Return Nothing

		If Not hr.ExistsAsDataset(tableInfoPath) Then Return Nothing

		If Not hr.ExistsAsDataset(tableValuesPath) Then Return Nothing


		Dim returnTable As New List(Of Point2DCollection)

		Dim infoArr(,) As Integer = New Integer(0, 0) {}
		hr.ReadDataset(tableInfoPath, infoArr)

		If cellIndexes Is Nothing Then
			Dim _arr(,) As Single = Nothing
			hr.ReadDataset(tableValuesPath, _arr)
			Dim notIdx = _arr.GetLength(1)
			returnTable.Capacity = infoArr.GetLength(0)
			For idx = 0 To infoArr.GetLength(0) - 1
				Dim pcol As Point2DCollection = Nothing
				Dim start = infoArr(idx, 0)
				Dim count = infoArr(idx, 1)
				If count > 0 Then
					Dim fPnts(count - 1, notIdx - 1) As Single
					' The byte offset is start × columns × 4 because Singles take 4 bytes. For
					' example, start 7 with 4 columns begins at byte 112, and count × 4 × 4 bytes
					' are copied.
					Buffer.BlockCopy(_arr, (start * notIdx) * 4, fPnts, 0, fPnts.Length * 4)
					pcol = New Point2DCollection(fPnts, xcol, ycol)
				End If
				returnTable.Add(pcol)
			Next
		Else
			' With explicit indices, each element's rows are read separately instead of loading
			' the whole values dataset.
			returnTable.Capacity = cellIndexes.Count()
			For Each cellIdx In cellIndexes

				Dim pcol As Point2DCollection = Nothing
				Dim count = infoArr(cellIdx, 1)
				If count > 0 Then
					Dim _arr(,) As Single = New Single(0, 0) {}
					hr.ReadRows(tableValuesPath, infoArr(cellIdx, 0), infoArr(cellIdx, 1), _arr)
					pcol = New Point2DCollection(_arr, xcol, ycol)
				End If
				returnTable.Add(pcol)
			Next
		End If

		Return returnTable
	End Function


	''' <summary>
	''' Only result files carry compute time steps; it returns Nothing for geometry files, for a
	''' missing dataset, or when a read fails.
	''' </summary>
	Function GetMeshComputationTimestepSeconds(meshIdx As Integer) As Single()
		If Not Geometry.IsResultFile Then Return Nothing
		Using h5 As New H5Reader(Me.SourceFilename)
			Try
				Dim meshName As String = GetFeatureName(meshIdx)
				Dim timestep As Single() = Nothing
				Dim tsPath As String = Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.ComputeTimeStep(meshName)
				If h5.ExistsAsDataset(tsPath) Then
					h5.ReadDataset(tsPath, timestep)
					Return timestep
				Else
					Return Nothing
				End If
			Catch ex As Exception
			End Try
			Return Nothing
		End Using
	End Function

#End Region

	''' <summary>
	''' Builds the path of the per-cell minimum elevation dataset written at the end of
	''' CreatePropertyTables.
	''' </summary>
	Public Function CellMinimumDataset(meshIdx As Integer) As String
		Return CellMinimumDataset(MakeMeshGroupName(meshIdx))
	End Function

	Public Shared Function CellMinimumDataset(meshgroup As String) As String
		Return meshgroup & "/Cells Minimum Elevation"
	End Function
	Public Shared Function CellLandCoverDataset(meshgroup As String) As String
		Return meshgroup & "/Cells Land Cover and Region"
	End Function
	Public Shared Function CellSoilNameDataset(meshgroup As String) As String
		Return meshgroup & "/Cells Soil Name"
	End Function
	Public Shared Function CellSoilIndexDataset(meshgroup As String) As String
		Return meshgroup & "/Cells Soil Index"
	End Function

	''' <summary>
	''' Exports one point per non-virtual cell centre, carrying the mesh name, cell index and stored
	''' minimum elevation, for all meshes.
	''' </summary>
	Private Function ExportMeshPoints() As PointFeatureLayer
		Const sindex As String = "Cell Index"
		Const sMeshName As String = "Mesh Name"
		Const sminE As String = "Min Elev"

		Dim meshPointTable As New PointFeatureLayer("Mesh Points")

		meshPointTable.AddAttributeColumn(sMeshName, GetType(String), Nothing, DataColumnViewState.FreeRange)
		meshPointTable.AddAttributeColumn(sindex, GetType(Integer), Nothing, DataColumnViewState.FreeRange)
		meshPointTable.AddAttributeColumn(sminE, GetType(Single), Nothing, DataColumnViewState.FreeRange)
		Using New WaitCursor(SharedData.RasMapper)
			For meshIDX As Integer = 0 To FeatureCount() - 1
				Dim meshName As String = GetFeatureName(meshIDX)
				Dim mesh As MeshFV2D = Me.Mesh(meshIDX)
				For cellIndex As Integer = 0 To mesh.NonVirtualCellCount - 1
					Dim cell = mesh.Cell(cellIndex)
					Dim newRow = meshPointTable.AddFeature(New Point(cell.Point.X, cell.Point.Y))
					newRow.Item(sMeshName) = meshName
					newRow.Item(sindex) = cellIndex
					newRow.Item(sminE) = cell.MinimumElevation
				Next
			Next
		End Using
		Return meshPointTable
	End Function


	''' <summary>
	''' Exports one multipoint per mesh holding all of its non-virtual cell centres.
	''' </summary>
	Private Function ExportMeshMultipoint() As MultiPointFeatureLayer
		Const sMeshName As String = "Mesh Name"

		Dim meshPointTable As New MultiPointFeatureLayer("Mesh Points")

		meshPointTable.AddAttributeColumn(sMeshName, GetType(String), Nothing, DataColumnViewState.FreeRange)
		For meshIDX As Integer = 0 To FeatureCount() - 1
			Dim meshName As String = GetFeatureName(meshIDX)
			Dim mesh As MeshFV2D = Me.Mesh(meshIDX)
			Dim pointms As New PointMs
			pointms.Capacity = mesh.NonVirtualCellCount
			For cellIndex As Integer = 0 To mesh.NonVirtualCellCount - 1
				Dim cell = mesh.Cell(cellIndex)
				pointms.Add(cell.Point.X, cell.Point.Y)
			Next
			Dim mp = New MultiPoint(pointms)
			Dim newRow = meshPointTable.AddFeature(mp)
			newRow.Item(sMeshName) = meshName
		Next

		Return meshPointTable
	End Function

	''' <summary>
	''' Exports each non-virtual cell polygon with its mesh name and cell index.
	''' </summary>
	Private Function ExportMeshPolygons() As PolygonFeatureLayer
		Const sIndex As String = "Cell Index"
		Const sMeshName As String = "Mesh Name"

		Dim meshPolygons As New PolygonFeatureLayer("Mesh Polygons")

		meshPolygons.AddAttributeColumn(sIndex, GetType(Integer), Nothing, DataColumnViewState.FreeRange)
		meshPolygons.AddAttributeColumn(sMeshName, GetType(String), Nothing, DataColumnViewState.FreeRange)

		For meshIDX As Integer = 0 To FeatureCount() - 1
			Dim meshName As String = GetFeatureName(meshIDX)
			Dim mesh As MeshFV2D = Me.Mesh(meshIDX)

			For cellIndex As Integer = 0 To mesh.NonVirtualCellCount - 1
				Dim cell = mesh.Cell(cellIndex)
				Dim newRow = meshPolygons.AddFeature(mesh.CellPolygon(cellIndex))
				newRow.Item(sMeshName) = meshName
				newRow.Item(sIndex) = cellIndex
			Next
		Next

		Return meshPolygons

	End Function

	''' <summary>
	''' Builds the face velocity result path for a mesh from its feature name.
	''' </summary>
	Public Function GetFaceVelocityDatasetName(fID As Integer) As String
		Return "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/2D Flow Areas/" &
			GetFeatureName(fID) & "/Face Velocity"
	End Function


	''' <summary>
	''' Collects the indices of rows whose up-to-date flag is False.
	''' </summary>
	Public Function GetOutOfDateMeshes() As List(Of Integer)
		Dim changedIdxs As New List(Of Integer)
		For idx As Integer = 0 To FeatureCount() - 1
			If GetMeshUpToDate(idx) = False Then
				changedIdxs.Add(idx)
			End If
		Next
		Return changedIdxs
	End Function

	Public Sub ComputeOutOfDateMeshes(Optional showProgress As Boolean = True)
		Dim changedIdxs = GetOutOfDateMeshes()
		ComputeMeshesFromInputs(changedIdxs, showProgress)
	End Sub

	''' <summary>
	''' Regenerates the one mesh only when it is flagged out of date.
	''' </summary>
	Public Sub ComputeOutOfDateMesh(idx As Integer, Optional showProgress As Boolean = True)
		Dim changedIdxs = GetOutOfDateMeshes()
		If changedIdxs.Contains(idx) Then
			ComputeMeshesFromInputs({idx}, showProgress)
		End If

	End Sub


	''' <summary>
	''' Regenerates meshes from the perimeter polygons, the mesh points inside each perimeter's
	''' development TIN, and the merged breaklines. Each processed mesh is flagged recomputed and
	''' loses its partial mesh. A mesh with an invalid perimeter or no TIN becomes Nothing, which a
	''' later save turns into a deleted group.
	''' </summary>
	Public Sub ComputeMeshesFromInputs(Optional meshIdxs As IEnumerable(Of Integer) = Nothing, Optional showProgress As Boolean = True)
		SharedData.ClearAllMeshCaches()
		' With no indices given, every feature is regenerated.
		If meshIdxs Is Nothing Then meshIdxs = Enumerable.Range(0, FeatureCount())
		If meshIdxs.Count = 0 Then Return

		' All mesh point features are pooled into one collection and filtered per perimeter below.
		Dim pts As New PointMs()
		For Each pts2 In Geometry.MeshPoints.Points()
			pts2.CopyTo(pts)
		Next

		' With one point or none, nothing is regenerated and no flags change, although caches were
		' already cleared above.
		If pts.Count <= 1 Then Return

		Dim meshBoundLyr = Geometry.MeshPerimeters
		For Each idx In meshIdxs
			' The flag is set before the validity checks, so a mesh that ends up Nothing is still
			' written as recomputed.
			SetMeshHasBeenRecomputed(idx, True)
			Me.SetPartialMesh(idx, Nothing)
			Dim meshpts As New PointMs()
			Dim bound As Polygon = meshBoundLyr.Polygon(idx)
			If Not Polygon.IsValidPolygon(bound) Then
				SetFeature(idx, Nothing)
				Continue For
			End If


			Dim meshBoundTin = meshBoundLyr.GetDevelopmentTin(idx)
			If meshBoundTin Is Nothing Then
				SetFeature(idx, Nothing)
				Continue For
			End If

			' Containment is tested against the development TIN rather than the raw polygon.
			For i = 0 To pts.Count - 1
				Dim p = pts(i)
				If meshBoundTin.ContainsPoint(p) Then meshpts.Add(p)
			Next

			Dim enforceablePolylines As Polyline = GetEnforceableBreaklines()

			Dim mesh As MeshFV2D = Nothing
			mesh = New MeshFV2D(bound, meshpts, enforceablePolylines, Nothing)

			' Only a successful build clears the out-of-date flag; the invalid cases above leave
			' it as it was.
			SetFeature(idx, mesh)

			SetMeshUpToDate(idx, True)
		Next
		SharedData.RASMapperReplot(Nothing)
	End Sub

#Region " Generate Mesh Sub Regions "

	''' <summary>
	''' Change counters of the breakline, mesh region and structure layers when _mergedBline was
	''' built; -1 forces a build on first use.
	''' </summary>
	Private _blineCounter As Long = -1
	Private _rgnCounter As Long = -1
	Private _strucCounter As Long = -1
	Private _mergedBline As Polyline = Nothing
	''' <summary>
	''' Returns one multipart polyline of valid breaklines, mesh region outlines and structure
	''' lines. It is rebuilt only when a change counter of one of the three source layers differs
	''' from the saved value.
	''' </summary>
	Private Function GetEnforceableBreaklines() As Polyline

		If _mergedBline IsNot Nothing Then
			If Geometry.BreakLines.FeatureChangedCount() = _blineCounter AndAlso
				Geometry.MeshRegions.FeatureChangedCount() = _rgnCounter AndAlso
				Geometry.Structures.FeatureChangedCount = _strucCounter Then

				Return _mergedBline
			End If
		End If


		Dim lyr As New PolylineFeatureLayer("bl")
		For Each bline In Geometry.BreakLines.Polylines()
			If Polyline.IsValidPolyline(bline) Then
				lyr.AddFeature(bline)
			End If
		Next

		' Mesh region polygons are added to the polyline layer, so their outlines are enforced as
		' lines.
		For Each bline In Geometry.MeshRegions.Polygons()
			If Polyline.IsValidPolyline(bline) Then
				lyr.AddFeature(bline)
			End If
		Next
		For Each bline In Geometry.Structures.Polylines()
			If Polyline.IsValidPolyline(bline) Then
				lyr.AddFeature(bline)
			End If
		Next

		_blineCounter = Geometry.BreakLines.FeatureChangedCount
		_rgnCounter = Geometry.MeshRegions.FeatureChangedCount
		_strucCounter = Geometry.Structures.FeatureChangedCount

		_mergedBline = lyr.CopyToMultiPartPolyline()
		Return _mergedBline

	End Function


	''' <summary>
	''' Builds quick meshes only for the area around the view. For each valid perimeter that
	''' overlaps the view, an existing partial mesh is kept if its valid extent contains the view;
	''' otherwise a new one is built from the perimeter clipped to an enlarged box and the mesh
	''' points inside it.
	''' </summary>
	Private Sub RecomputePartialMeshes(viewBox As Extent)

		' A quarter of the view width and height is passed to Extend for each side. For example, a
		' 1000-wide view gives 250 per side.
		Dim vbw As Double = viewBox.Width * 0.5
		Dim vbh As Double = viewBox.Height * 0.5
		Dim biggerViewBox As Extent = viewBox.Extend(vbw * 0.5, vbw * 0.5, vbh * 0.5, vbh * 0.5)

		Dim meshBoundLyr = Geometry.MeshPerimeters
		If meshBoundLyr Is Nothing Then Return
		Dim mp As MeshPointLayer = Geometry.MeshPoints

		If mp Is Nothing Then Return
		Dim mpo As MultiPoint
		' Only the first mesh point feature is used; an empty layer gives an empty point set.
		If mp.FeatureCount() = 0 Then
			mpo = New MultiPoint(New List(Of PointM))
		Else
			mpo = mp.Points(0)
		End If

		Dim enforceablePolylines As Polyline = GetEnforceableBreaklines()
		Dim meshptsie As PointMs = Nothing
		Dim bigerBoxPolygon = biggerViewBox.ToPolygon()

		For idx As Integer = 0 To FeatureCount() - 1
			Dim boundpgon As Polygon = meshBoundLyr.Polygon(idx)

			If boundpgon Is Nothing OrElse Not Polygon.IsValidPolygon(boundpgon) Then
				SetPartialMesh(idx, Nothing)
				Continue For
			End If

			If boundpgon.AreaIntersects(viewBox) Then

				Dim pmesh As PartialMesh = GetPartialMesh(idx)
				If pmesh Is Nothing OrElse Not pmesh.ValidExtent.Contains(viewBox) Then
					SetPartialMesh(idx, Nothing)
					' The perimeter is clipped to the enlarged box and meshed with its own
					' development TIN.
					Dim trimPgon As Polygon = GeoProcessing.IntersectPolygon(boundpgon, bigerBoxPolygon, 1000)
					If trimPgon Is Nothing Then
						Continue For
					End If
					Dim meshBoundaryTin As DevelopmentTin = PolygonFeatureLayer.ComputeDevelopmentTIN(trimPgon)
					If meshBoundaryTin Is Nothing Then
						Continue For
					End If

					' Points in the enlarged box are filtered once per call and reused for every
					' mesh.
					If meshptsie Is Nothing Then
						meshptsie = New PointMs()
						For pntIDX = 0 To mpo.Count - 1
							Dim pnt As PointM = mpo.PointM(pntIDX)
							If biggerViewBox.Contains(pnt) Then
								meshptsie.Add(pnt)
							End If
						Next
					End If

					' More than 10000 candidate points skips building a partial mesh for this
					' perimeter.
					If meshptsie.Count > 10000 Then
						Continue For
					End If

					Dim pntsOnMesh As New PointMs
					For pntIDX = 0 To meshptsie.Count - 1
						Dim pnt As PointM = meshptsie(pntIDX)
						If meshBoundaryTin.ContainsPoint(pnt) Then pntsOnMesh.Add(pnt)
					Next
					Dim pmsh As MeshFV2D = New MeshFV2D(trimPgon, pntsOnMesh, enforceablePolylines, Nothing)
					' The partial mesh is stored with the enlarged box as its extent and the
					' current time.
					SetPartialMesh(idx, New PartialMesh(pmsh, biggerViewBox, Date.Now))

				Else
					Continue For
				End If
			End If
		Next

	End Sub

#End Region


	''' <summary>
	''' Incomplete meshes are flagged out of date at the start of an edit session, so the next
	''' regeneration rebuilds them.
	''' </summary>
	Public Overrides Sub OnStartEditSession()
		MyBase.OnStartEditSession()
		For idx As Integer = 0 To FeatureCount() - 1
			If Me.Mesh(idx).IsComplete = False Then SetMeshUpToDate(idx, False)
		Next
	End Sub


#Region " Profiling Function Testing Methods "
	''' <summary>
	''' Checks every face of one mesh against the default 0.01 relative threshold.
	''' </summary>
	Private Sub ProcessFaceFlowDifferences(meshIdx As Integer)
		Dim m2d As MeshFV2D = Meshes()(meshIdx)
		For fIdx As Integer = 0 To m2d.FaceCount - 1
			ProcessFaceFlowDifferences(meshIdx, m2d, fIdx, DefaultCellMinAreaFraction)
		Next
	End Sub

	Public Sub ProcessFaceFlowDifferences(meshIdx As Integer, fIdx As Integer)
		ProcessFaceFlowDifferences(meshIdx, Me.Mesh(meshIdx), fIdx, DefaultCellMinAreaFraction)
	End Sub
	''' <summary>
	''' Compares engine face flow with flow rebuilt from face tables over all profiles. Perimeter
	''' faces and profiles where either flow is zero are skipped. It tracks the largest absolute
	''' error, the sum of absolute errors, and the largest error relative to the engine flow.
	''' </summary>
	Private Sub ProcessFaceFlowDifferences(meshIdx As Integer, mesh As MeshFV2D, fIdx As Integer, Optional pctErrThreshold As Single = RASD2FlowArea.DefaultCellMinAreaFraction)
		If mesh.FaceIsPerimeter(fIdx) Then Return
		Dim computeFlowPV As Single() = GetSummedFaceFlowTimeSeries_ComputeEngine(meshIdx, fIdx)
		Dim postprocessedFlows As Single() = GetSummedFaceFlowTimeSeries_PostProcessed(meshIdx, fIdx)
		Dim maxRelDiff As Single = 0
		Dim relV1 As Single = 0
		Dim maxAbsDiff As Single = 0
		Dim sumThing As Single = 0
		For i As Integer = 0 To computeFlowPV.Count - 1
			Dim flow1 As Single = computeFlowPV(i)
			Dim flow2 As Single = postprocessedFlows(i)

			If flow1 = 0 AndAlso flow2 <> 0 Then
				Continue For
			ElseIf flow1 <> 0 AndAlso flow2 = 0 Then
				Continue For
			ElseIf flow1 = 0 OrElse flow2 = 0 Then
				Continue For
			End If
			Dim absErr As Single = Math.Abs(flow1 - flow2)

			maxAbsDiff = Math.Max(maxAbsDiff, absErr)

			sumThing += absErr

			' The relative error is taken against the engine flow; for example, engine 100 and
			' rebuilt 103 give 0.03, above the 0.01 default.
			Dim relDiff As Single = Math.Abs(absErr / flow1)
			If relDiff > maxRelDiff Then
				maxRelDiff = relDiff
				relV1 = flow1
			End If
		Next
		If maxRelDiff > pctErrThreshold Then
			Dim str As String = fIdx.ToString & ": " & Math.Round(maxRelDiff * 100, 2).ToString & "% error @ " & relV1.ToString & " " & SharedData.FlowUnits & ". " & $"(MaxABSErr={maxAbsDiff.ToString}, Sum={sumThing.ToString})"
		End If

	End Sub

	Public Function GetSummedFaceFlowTimeSeries_ComputeEngine(meshIdx As Integer, faceIdx As Integer) As Single()
		Dim volumeAggregation As Single() = Nothing
		Return GetSummedFaceFlowTimeSeries_ComputeEngine(meshIdx, {faceIdx}.ToList(), {False}.ToList(), volumeAggregation)
	End Function

	''' <summary>
	''' Sums the engine's face flows per profile over the listed faces, negating those flagged. It
	''' also fills a running volume by trapezoids between profiles. Returns Nothing when the face
	''' flow dataset is absent, although the volume array has already been allocated.
	''' </summary>
	Public Function GetSummedFaceFlowTimeSeries_ComputeEngine(meshIdx As Integer, uniqueFaces As List(Of Integer), shouldNegateFaceFlows As List(Of Boolean), ByRef volume_aggregation() As Single) As Single()

		Dim m2d As MeshFV2D = Meshes()(meshIdx)

		Dim rasResults As RASResults = Geometry.Results
		Dim faceCum(rasResults.ProfileCount - 1) As Single
		volume_aggregation = New Single(rasResults.ProfileCount - 1) {}

		Dim faceFlows As Single(,) = Nothing
		Using h5r As New H5Reader(rasResults.SourceFilename)

			Dim hds As String = Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FaceFlow(GetFeatureName(meshIdx))
			' The result file is opened only to read the full face flow array, indexed by
			' (profile, face).
			If Not h5r.ExistsAsDataset(hds) Then Return Nothing

			h5r.ReadDataset(hds, faceFlows)
		End Using
		Dim lastFaceValues = New Dictionary(Of Integer, Single)
		Dim dt = rasResults.MappingDTSeconds

		For profileIdx As Integer = 0 To rasResults.ProfileCount - 1

			' The volume is cumulative: each profile starts from the previous total.
			If profileIdx > 0 Then volume_aggregation(profileIdx) = volume_aggregation(profileIdx - 1)

			For uniqueFaceIdx As Integer = 0 To uniqueFaces.Count - 1
				Dim faceIdx = uniqueFaces(uniqueFaceIdx)
				Dim negateFaceFlow = shouldNegateFaceFlows(uniqueFaceIdx)
				Dim faceFlow As Single = faceFlows(profileIdx, faceIdx)
				If negateFaceFlow Then faceFlow *= -1
				faceCum(profileIdx) += faceFlow

				If profileIdx > 0 Then
					'Calculate Volume Aggregation
					Dim lastFace = lastFaceValues(faceIdx)

					Dim minVal As Single
					Dim maxVal As Single
					' min × dt + ½ × dt × (max − min) equals dt × the mean of the two flows. For
					' example, flows 10 and 20 with dt 60 add 900.
					If lastFace > faceFlow Then
						minVal = faceFlow
						maxVal = lastFace
					Else
						minVal = lastFace
						maxVal = faceFlow
					End If
					' Previous flows are keyed by face index, so a face listed twice reuses its
					' latest value.
					volume_aggregation(profileIdx) +=
						CSng(minVal * dt + (0.5 * dt * (maxVal - minVal)))
				End If
				lastFaceValues(faceIdx) = faceFlow
			Next

		Next

		Return faceCum

	End Function

	Public Function GetSummedFaceFlowTimeSeries_PostProcessed(ByVal meshIdx As Integer, ByVal fidx As Integer) As Single()
		Return GetSummedFaceFlowTimeSeries_PostProcessed(meshIdx, {fidx}.ToList(), {False}.ToList(), Nothing, Nothing)
	End Function

	''' <summary>
	''' Rebuilds face flows from results as table area at the face water surface times face
	''' velocity, using the same sums, sign flags and trapezoid volume as the engine version. It
	''' also returns the mean face water surface per profile, or -9999 when none. Two shared
	''' settings are changed for the run and restored just before returning.
	''' </summary>
	Public Function GetSummedFaceFlowTimeSeries_PostProcessed(meshIdx As Integer, uniqueFaces As List(Of Integer), shouldNegateFaceFlows As List(Of Boolean), Optional ByRef volume_aggregation() As Single = Nothing, Optional ByRef faceWSAvg As Single() = Nothing) As Single()

		' Setting the plot tolerance to 0 and the face WS mode to Ben affects every user of these
		' shared values while this method runs.
		Dim realTolValue As Single = RasMapperLib.RASResults.MinWSPlotTolerance
		RasMapperLib.RASResults.MinWSPlotTolerance = 0

		Dim realMethodValue As SharedData.FaceWSMethod = SharedData.FaceWSMode
		SharedData.FaceWSMode = SharedData.FaceWSMethod.Ben

		Dim m2d As MeshFV2D = Meshes()(meshIdx)

		Dim rasResults As RASResults = Geometry.Results
		Dim faceCum(rasResults.ProfileCount - 1) As Single
		volume_aggregation = New Single(rasResults.ProfileCount - 1) {}
		faceWSAvg = New Single(rasResults.ProfileCount - 1) {}
		Dim faceWSTSum(rasResults.ProfileCount - 1) As Single
		Dim faceWSCount(rasResults.ProfileCount - 1) As Integer

		' Inverting the face area tables makes X the elevation and Y the area, so Query can look
		' up area by water surface.
		Dim tablePoints = ReadFaceAreaTables(meshIdx)
		For Each p In tablePoints
			p.InvertXY()
		Next

		Dim faceWSEL = GetFaceWSELTimeSeries(meshIdx, uniqueFaces)
		Dim faceVelocities = GetFaceVelocityTimeSeries(meshIdx, uniqueFaces)

		Dim dt = rasResults.MappingDTSeconds
		Dim lastFaceValues = New Dictionary(Of Integer, Single)
		For profileIdx As Integer = 0 To rasResults.ProfileCount - 1

			If profileIdx > 0 Then volume_aggregation(profileIdx) = volume_aggregation(profileIdx - 1)

			For uniqueFaceIdx As Integer = 0 To uniqueFaces.Count - 1
				Dim faceIdx = uniqueFaces(uniqueFaceIdx)
				Dim negateFaceFlow = shouldNegateFaceFlows(uniqueFaceIdx)
				Dim eqFaceWSEL = faceWSEL(faceIdx)(profileIdx)
				Dim isPerimeter = m2d.FaceIsPerimeter(faceIdx)
				Dim faceFlow As Single = 0
				' An interior face with no hydraulic connection carries no flow; perimeter faces
				' are always evaluated.
				If eqFaceWSEL.HydraulicConnection = RasMapperLib.Mesh.HydraulicConnection.None AndAlso Not isPerimeter Then
					faceFlow = 0
				Else
					Dim maxValue As Single
					' The face water surface is the higher of the two sides, ignoring a -9999
					' side.
					If eqFaceWSEL.ValueA = -9999 Then
						maxValue = eqFaceWSEL.ValueB
					ElseIf eqFaceWSEL.ValueB = -9999 Then
						maxValue = eqFaceWSEL.ValueA
					Else
						maxValue = Math.Max(eqFaceWSEL.ValueA, eqFaceWSEL.ValueB)
					End If

					If maxValue <> -9999 Then
						'Do face area
						Dim hitMax As Boolean, hitMult As Boolean
						Dim faceAreaInt = tablePoints(faceIdx).Query(maxValue, hitMax, hitMult)
						' Above the top of the table the area is extended by a rectangle. For
						' example, a table top at 105, WS 106 and a 20-long face add 20 to the
						' area.
						If hitMult Then
							Dim lastX As Single = tablePoints(faceIdx).Last().X
							Dim extraWS As Single = maxValue - lastX
							Dim segLen As Single = CSng(m2d.FacePolylineLength(faceIdx))
							faceAreaInt += extraWS * segLen
						End If

						faceWSTSum(profileIdx) += maxValue
						faceWSCount(profileIdx) += 1

						' Face flow is the area from the table times the face velocity for the
						' profile.
						faceFlow = faceAreaInt * faceVelocities(faceIdx)(profileIdx)
						If negateFaceFlow Then faceFlow *= -1
					End If

					faceCum(profileIdx) += faceFlow
					If profileIdx > 0 Then
						'Calculate Volume Aggregation
						Dim lastFace = lastFaceValues(faceIdx)

						Dim minVal As Single
						Dim maxVal As Single
						If lastFace > faceFlow Then
							minVal = faceFlow
							maxVal = lastFace
						Else
							minVal = lastFace
							maxVal = faceFlow
						End If
						volume_aggregation(profileIdx) +=
							CSng(minVal * dt + (0.5 * dt * (maxVal - minVal)))
					End If
				End If
				' An unconnected interior face records 0 as its last flow, without adding to the
				' volume.
				lastFaceValues(faceIdx) = faceFlow
			Next
		Next


		' The mean face water surface per profile covers only faces that had a valid value.
		For pIdx As Integer = 0 To rasResults.ProfileCount - 1
			Dim faceSegWSCount As Integer = faceWSCount(pIdx)
			Dim faceWSSum As Single = faceWSTSum(pIdx)

			If faceSegWSCount = 0 Then
				faceWSAvg(pIdx) = -9999
			Else
				faceWSAvg(pIdx) = faceWSSum / faceSegWSCount
			End If
		Next

		SharedData.FaceWSMode = realMethodValue
		RASResults.MinWSPlotTolerance = realTolValue
		Return faceCum

	End Function

	''' <summary>
	''' Reads the water surface time series of the cells around the listed faces. For each profile
	''' it computes sloping face values from that profile's cell snapshot, giving one FaceValues
	''' array per face across all profiles.
	''' </summary>
	Private Function GetFaceWSELTimeSeries(meshIdx As Integer, uniqueFaces As List(Of Integer)) As Dictionary(Of Integer, RasMapperLib.Mesh.FaceValues())

		Dim m2d As MeshFV2D = Meshes()(meshIdx)
		Dim rasResults As RASResults = Geometry.Results
		Dim cellIdxs As List(Of Integer) = m2d.UniqueCellsAroundFaces(uniqueFaces)
		Dim returnvals As New Dictionary(Of Integer, RasMapperLib.Mesh.FaceValues())

		Dim wseTS As Render.WaterSurfaceTimeSeries = New Render.WaterSurfaceTimeSeries(rasResults, Nothing)
		Dim cellWSTS = wseTS.Read2DCellTimeseries(meshIdx, cellIdxs)

		Dim cellWSSnapShot As New Dictionary(Of Integer, Single)

		' Every face gets a profile-length array before the loop fills it slot by slot.
		For Each faceIDx As Integer In uniqueFaces
			Dim faceValueArray(rasResults.ProfileCount - 1) As RasMapperLib.Mesh.FaceValues
			returnvals(faceIDx) = faceValueArray
		Next

		For i As Integer = 0 To rasResults.ProfileCount - 1

			' The snapshot dictionary is overwritten each profile with that profile's cell water
			' surfaces.
			For Each valuePair In cellWSTS
				cellWSSnapShot(valuePair.Key) = valuePair.Value(i)
			Next

			Dim faceWSEL = Render.SlopingFactors.ComputeSlopingWSFaceFactors(m2d, cellWSSnapShot, uniqueFaces)

			For fid = 0 To uniqueFaces.Count - 1
				returnvals(uniqueFaces(fid))(i) = faceWSEL(fid)
			Next
		Next

		Return returnvals

	End Function

	''' <summary>
	''' Reads the velocity time series of only the listed faces from the results.
	''' </summary>
	Private Function GetFaceVelocityTimeSeries(meshIdx As Integer, uniqueFaces As List(Of Integer)) As Dictionary(Of Integer, Single())
		Dim m2d As MeshFV2D = Meshes()(meshIdx)
		Dim rasResults As RASResults = Geometry.Results
		Dim velocityTS As Render.VelocityTimeSeries = New Render.VelocityTimeSeries(rasResults, Nothing)

		Return velocityTS.Read2DFaceTimeseries(meshIdx, uniqueFaces)
	End Function


	''' <summary>
	''' Returns a face location function: the face centroid when centroid adjustment is on and
	''' centroids could be cached, otherwise the cached face midside point.
	''' </summary>
	Public Function GetFaceLocationFunc(meshIdx As Integer) As Func(Of Integer, Point2Double)
		Dim m2d As MeshFV2D = Meshes()(meshIdx)
		Dim meshName = GetFeatureName(meshIdx)
		If RASResults.UseFaceCentroidAdjustment AndAlso m2d.EnsureFaceCentroidCached(Me, meshName) Then
			Dim computeFaceLoc = Function(fidx As Integer) New Point2Double(m2d.FaceCentroidPoint(fidx))

			Return computeFaceLoc
		End If

		m2d.EnsureFaceMidsideCached()
		Dim computeFaceLoc2 = Function(fIdx As Integer) m2d.GetFaceMidSide(fIdx).Point
		Return computeFaceLoc2
	End Function

#End Region

#Region "Attribute Table Column Properties"

	''' <summary>
	''' Unset cells read as NaN; HasFatalPropertyTableStates and CreatePropertyTables treat NaN as
	''' missing. The other getters below share this default.
	''' </summary>
	Public Function GetFilterTolCellVol(fid As Integer) As Single
		Return FeatureTable().GetSingle(fid, sCellVolumeTol, Single.NaN)
	End Function
	''' <summary>
	''' Setters write straight to the row. When a stamp exists, a new value differs from the stamped
	''' one and marks the tables out of date.
	''' </summary>
	Public Sub SetFilterTolCellVol(fid As Integer, value As Single)
		FeatureRow(fid)(sCellVolumeTol) = value
	End Sub

	Public Function GetFilterCellMinAreaFrac(fid As Integer) As Single
		Return FeatureTable.GetSingle(fid, sCellMinAreaFraction, Single.NaN)
	End Function
	Public Sub SetFilterCellMinAreaFrac(fid As Integer, value As Single)
		FeatureRow(fid)(sCellMinAreaFraction) = value
	End Sub
	Public Function GetFilterTolFaceProfile(fid As Integer) As Single
		Return FeatureTable().GetSingle(fid, sFaceProfileTol, Single.NaN)
	End Function
	Public Sub SetFilterTolFaceProfile(fid As Integer, value As Single)
		FeatureRow(fid)(sFaceProfileTol) = value
	End Sub
	Public Function GetFilterTolFaceElevArea(fid As Integer) As Single
		Return FeatureTable().GetSingle(fid, sFaceElevAreaTol, Single.NaN)
	End Function
	Public Sub SetFilterTolFaceElevArea(fid As Integer, value As Single)
		FeatureRow(fid)(sFaceElevAreaTol) = value
	End Sub
	Public Function GetFaceAreaConveyanceRatioTol(fid As Integer) As Single
		Return FeatureTable().GetSingle(fid, sFaceAreaConveyanceRatioTol, Single.NaN)
	End Function
	Public Sub SetFaceAreaConveyanceRatioTol(fid As Integer, value As Single)
		FeatureRow(fid)(sFaceAreaConveyanceRatioTol) = value
	End Sub
	Public Function GetFaceLaminarDepth(fid As Integer) As Single
		Return FeatureTable().GetSingle(fid, sFaceLaminarDepth, Single.NaN)
	End Function
	Public Sub SetFaceLaminarDepth(fid As Integer, value As Single)
		FeatureRow(fid)(sFaceLaminarDepth) = value
	End Sub

	Public Function GetManningsN(fid As Integer) As Single
		Return FeatureTable.GetSingle(fid, sManningsN, Single.NaN)
	End Function
	Public Sub SetManningsN(fid As Integer, value As Single)
		FeatureRow(fid)(sManningsN) = value
	End Sub


#End Region


#Region "NotifyMeshInputsChanged"
	''' <summary>
	''' Applies the per-feature notification to every mesh.
	''' </summary>
	Public Sub NotifyMeshInputsChanged()
		For fid As Integer = 0 To FeatureCount() - 1
			NotifyMeshInputsChanged(fid)
		Next
	End Sub

	''' <summary>
	''' Only while editing: it flags the mesh out of date and drops its partial mesh so both are
	''' rebuilt.
	''' </summary>
	Public Sub NotifyMeshInputsChanged(fid As Integer)
		If Me.IsEditingData Then
			Dim wasComplete = GetMeshUpToDate(fid)
			SetMeshUpToDate(fid, False)
			SetPartialMesh(fid, Nothing)
		End If
	End Sub
	Public Sub NotifyMeshInputsChanged(pgon As Polygon)
		NotifyMeshInputsChanged(CType(pgon, Polyline))
	End Sub

	''' <summary>
	''' Already out-of-date meshes are notified again, which clears their partial meshes. Others are
	''' notified when their perimeter contains or crosses the changed line.
	''' </summary>
	Public Sub NotifyMeshInputsChanged(pline As Polyline)
		If Not Me.IsEditingData Then
			Return
		End If

		For fid As Integer = 0 To FeatureCount() - 1
			If Not GetMeshUpToDate(fid) Then
				NotifyMeshInputsChanged(fid)
				Continue For
			End If
			Dim pg = Mesh(fid).Perimeter
			If Not Polygon.IsValidPolygon(pg) Then Continue For
			If Not Polyline.IsValidPolyline(pline) Then Continue For
			If pg.ContainsOrIntersects(pline) Then NotifyMeshInputsChanged(fid)
		Next
	End Sub

	''' <summary>
	''' Same rule for a single point, tested with the mesh perimeter's Contains.
	''' </summary>
	Public Sub NotifyMeshInputsChanged(pt As PointM)
		If Not Me.IsEditingData Then
			Return
		End If
		For fid As Integer = 0 To FeatureCount() - 1
			If Not GetMeshUpToDate(fid) Then
				NotifyMeshInputsChanged(fid)
				Continue For
			End If
			Dim pg = Mesh(fid).Perimeter
			If Not Polygon.IsValidPolygon(pg) Then Continue For
			If pg.Contains(pt) Then NotifyMeshInputsChanged(fid)

		Next
	End Sub

	''' <summary>
	''' For a batch of points, each mesh is tested against its perimeter's development TIN and
	''' notified at the first point inside it.
	''' </summary>
	Public Sub NotifyMeshInputsChanged(pts As IEnumerable(Of PointM))
		If Not Me.IsEditingData Then
			Return
		End If
		For fid As Integer = 0 To FeatureCount() - 1
			If Not GetMeshUpToDate(fid) Then
				NotifyMeshInputsChanged(fid)
				Continue For
			End If

			Dim mesh = Me.Mesh(fid)
			Dim pgon = Geometry.MeshPerimeters.Polygon(fid)

			' The perimeter polygon is validated after conversion to the geospatial polygon type.
			If Not Geospatial.Vectors.Polygon.IsValidPolygon(Utilities.Converter.Convert(pgon)) Then Continue For
			Dim tin = Geometry.MeshPerimeters.GetDevelopmentTin(fid)

			For Each pt In pts
				If tin.ContainsPoint(pt) Then
					NotifyMeshInputsChanged(fid)
					Exit For
				End If
			Next
		Next
	End Sub
#End Region

#Region "PartialMesh"
	''' <summary>
	''' An unset cell may read as DBNull; both DBNull and Nothing return Nothing.
	''' </summary>
	Public Function GetPartialMesh(fid As Integer) As PartialMesh
		Dim obj = FeatureRow(fid)(sPartialMesh)
		If IsDBNull(obj) OrElse obj Is Nothing Then
			Return Nothing
		Else
			Return TryCast(obj, PartialMesh)
		End If
	End Function

	Public Sub SetPartialMesh(fid As Integer, value As PartialMesh)
		FeatureRow(fid)(sPartialMesh) = value
	End Sub

	''' <summary>
	''' The up-to-date flag is the bookkeeping behind GetOutOfDateMeshes and ComputeOutOfDateMeshes.
	''' </summary>
	Public Function GetMeshUpToDate(fid As Integer) As Boolean
		Return FeatureTable().GetBoolean(fid, sCurrentComputedMeshUpToDate)

	End Function

	Public Sub SetMeshUpToDate(fid As Integer, value As Boolean)
		FeatureRow(fid)(sCurrentComputedMeshUpToDate) = value
	End Sub


	Public Function GetMeshHasBeenRecomputed(fid As Integer) As Boolean
		Return FeatureTable.GetBoolean(fid, sMeshHasBeenRecomputed)
	End Function
	Public Sub SetMeshHasBeenRecomputed(fid As Integer, value As Boolean)
		FeatureRow(fid)(sMeshHasBeenRecomputed) = value
	End Sub

#End Region

	''' <summary>
	''' Plain holder of public fields; none have initializers, so each list stays Nothing until a
	''' caller assigns it.
	''' </summary>
	Public Class ResampleInfoPerRFI
		Public PerimeterValues As List(Of Single())
		Public MaskValues As List(Of Byte())
		Public TiffValues As List(Of Single())
		Public MeshCellIndex As Integer
		Public TileRows As List(Of RasMapperLib.Terrain.TileRow)
		Public TileColumns As List(Of RasMapperLib.Terrain.TileColumn)
		Public TileRaster As RasterM
	End Class

End Class
