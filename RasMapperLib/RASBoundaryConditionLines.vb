' Keeps the boundary condition lines of a geometry as a polyline feature layer. Each row holds a
' name, the name of the 2D flow area or storage area the line connects to, and a connection type,
' plus hidden columns for the cells crossed, the faces crossed and the perimeter polyline. Loading
' from HDF reads the polylines and the managed attributes, then regroups the flat connectivity
' tables, keyed by "BC Line ID", into those hidden columns. ComputeConnectivity checks every line
' against its area, fills the hidden columns and writes them back, together with a Length column.
' The result readers open the results HDF file and look up hydrograph datasets by feature name,
' and the binary Stream pair writes and reads the same four fields in a fixed order.
Imports System.IO
Imports H5Assist.VB
Imports H5Assist.Identifiers
Imports Utility
Imports Utility.Extensions
Imports Utility.Progress
Imports RasMapperLib.Names

''' <summary>
''' Implements IGeometryLayer for loading and saving in the geometry HDF file, and IFlowHydrograph
''' for reading results; the row index (fid) is the key that ties every hidden column and HDF table
''' to a feature.
''' </summary>
Public Class RASBoundaryConditionLines
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer, IFlowHydrograph
    ''' <summary>
    ''' Explicit interface member that always reports the constant group path below.
    ''' </summary>
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String = HDFGroupName Implements IGeometryLayer.HDFGroupName

    Public Const HDFGroupName As String = "Geometry/Boundary Condition Lines"
    ''' <summary>
    ''' In each of these three connectivity tables, every row names its feature by "BC Line ID",
    ''' which is the feature index at the time of writing, so they only line up with the polylines
    ''' while the feature order is unchanged.
    ''' </summary>
    Public Const HDFCellListDataset As String = HDFGroupName & "/Internal Cells"
    Public Const HDFExternalFaceListDataset As String = HDFGroupName & "/External Faces"
    Public Const HDFInternalFaceListDataset As String = HDFGroupName & "/Internal Faces"
    ''' <summary>
    ''' Column names of the in-memory feature table; the last three hold object lists and a polyline
    ''' that are never written as plain attributes.
    ''' </summary>
    Public Const sConnectionType As String = "Connection Type"
    Public Const sCellList As String = "Cells Crossed"
    Public Const sFaceList As String = "Faces Crossed"
    Public Const sMeshPerimPolyline As String = "Mesh Perimeter Polyline"

    Public Overrides Property SimpleFeatureTypeName As String = "BC Line"

    Private _Geometry As RASGeometry
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property


    ''' <summary>
    ''' Neither flag is assigned anywhere else in this class, so these overrides return fixed
    ''' values.
    ''' </summary>
    Private _ForwardEditRequestsToParent As Boolean = True
    Private _CanRename As Boolean = False
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get
    End Property
    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            Return _CanRename
        End Get
    End Property
    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Boundary Condition Lines"
        End Get
    End Property

    Public Sub New(geometry As RASGeometry)
        MyBase.New("Boundary Condition Lines", geometry.SourceFilename, True, True)
        _Geometry = geometry
    End Sub
    ''' <summary>
    ''' The three managed columns are read and written with the HDF attribute table, and the
    ''' connection type is stored there under XMLTypeAttr; the invisible columns hold in-memory
    ''' objects that are filled by the connectivity load or compute, plus the flag telling whether a
    ''' name was generated.
    ''' </summary>
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        AddManagedAttributeColumn("Name", "Name", GetType(String), , DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("SA/2D Area", "SA-2D", GetType(String), , DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn(sConnectionType, XMLTypeAttr, GetType(String), , DataColumnViewState.GrayedOut, False)
        AddAttributeColumn(sCellList, GetType(List(Of MeshFV2D.ProfileCellRange)), , DataColumnViewState.Invisible)
        AddAttributeColumn(sFaceList, GetType(List(Of MeshFV2D.ProfileFaceRange)), , DataColumnViewState.Invisible)
        AddAttributeColumn(sMeshPerimPolyline, GetType(Polyline), , DataColumnViewState.Invisible)
        AddAttributeColumn(sIsDefaultName, GetType(Boolean), , DataColumnViewState.Invisible)
    End Sub
    Public Overrides Property FeaturesRequireUniqueNames As Boolean = True
    ''' <summary>
    ''' Nothing is loaded unless the group exists, and connectivity is read only when the attribute
    ''' table is present, because the connectivity setters write into rows that ReadPolyFeatures
    ''' must already have created.
    ''' </summary>
    Protected Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        If hr.ExistsAsGroup(HDFGroupName) Then
            HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroupName & "/Polyline", False, False)
            Dim attributeTable As String = HDFGroupName & "/Attributes"
            If hr.ExistsAsDataset(attributeTable) Then
                ReadManagedColumns(hr, attributeTable)
                HDFLoadConnectivityMetadata(hr)
            End If
        End If
    End Sub
    ''' <summary>
    ''' All three connectivity tables are always removed first, so after a save the file holds no
    ''' connectivity until ComputeConnectivity writes it again; a layer with zero features removes
    ''' its whole group.
    ''' </summary>
    Protected Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        hw.Delete(HDFCellListDataset)
        hw.Delete(HDFExternalFaceListDataset)
        hw.Delete(HDFInternalFaceListDataset)
        If FeatureCount() = 0 Then
            hw.Delete(HDFGroupName)
            Exit Sub
        End If
        hw.CreateGroup(HDFGroupName)
        HDF5Storage.WritePolylineFeatures(Me, hw, HDFGroupName & "/Polyline")
        WriteManagedColumns(hw, HDFGroupName & "/Attributes")
    End Sub
    ''' <summary>
    ''' Layout: an Int32 count, then for each feature its polyline, name, area name and connection
    ''' type; the shared Stream reader below must read in exactly this order.
    ''' </summary>
    Public Sub Stream(bw As BinaryWriter)
        bw.Write(FeatureCount)
        For i As Integer = 0 To FeatureCount() - 1
            GetPolyline(i).Stream(bw)
            bw.WriteStringA(GetFeatureName(i))
            bw.WriteStringA(GetSA2DName(i))
            bw.WriteStringA(GetConnectionType(i))
        Next
    End Sub
    ''' <summary>
    ''' Table reload and feature-changed handling are suppressed so that AddFeature does not run
    ''' SetupNewBCLine and replace the streamed names with generated ones; each feature is added
    ''' before its setters run, because the setters index the row by i.
    ''' </summary>
    Public Shared Function Stream(br As BinaryReader, geom As RASGeometry) As RASBoundaryConditionLines
        Dim BCLines = New RASBoundaryConditionLines(geom)
        BCLines.InitializeEmptyFeatureTable()
        BCLines.SuppressTableReload(True)
        BCLines.SuppressFeatureChanged(True)
        Dim nft As Integer = br.ReadInt32
        For i As Integer = 0 To nft - 1
            BCLines.AddFeature(RasMapperLib.Polyline.Stream(br))
            BCLines.SetFeatureName(i, br.ReadStringA)
            BCLines.SetSA2DName(i, br.ReadStringA)
            BCLines.SetConnectionType(i, br.ReadStringA)
        Next
        Return BCLines
    End Function
    ''' <summary>
    ''' Rows are grouped by BC Line ID, keeping file order within each feature. For example, rows
    ''' (ID 0, cell 5), (ID 1, cell 7), (ID 0, cell 6) give feature 0 the cells 5 then 6 and feature
    ''' 1 the cell 7. Any exception, such as a missing field or an ID with no row, silently ends the
    ''' load, including the face tables, and lists already assigned stay in place.
    ''' </summary>
    Private Sub HDFLoadConnectivityMetadata(hr As H5Reader)
        Try
            If hr.ExistsAsDataset(HDFCellListDataset) Then
                'Read the data from the internal cells dataset
                Dim data As Dictionary(Of CompoundFieldDefinition, Array) = hr.ReadCompoundElements(HDFCellListDataset)
                Dim tmp As New Dictionary(Of Integer, List(Of MeshFV2D.ProfileCellRange))
                ' Every field of a compound dataset has the same number of elements, so the row
                ' count can come from the first field.
                Dim nItems As Integer = data.First.Value.Length
                ' Fields are found by name rather than by position; First throws when a name is
                ' missing, and the Catch below handles that.
                Dim bcIDs() As Integer = data.First(Function(kvp) kvp.Key.Name = "BC Line ID").Value
                Dim cellIndices() As Integer = data.First(Function(kvp) kvp.Key.Name = "Cell Index").Value
                Dim stationStarts() As Single = data.First(Function(kvp) kvp.Key.Name = "Station Start").Value
                Dim stationEnds() As Single = data.First(Function(kvp) kvp.Key.Name = "Station End").Value
                For i As Integer = 0 To nItems - 1
                    Dim bcID As Integer = bcIDs(i)
                    Dim cellIdx As Integer = cellIndices(i)
                    Dim startStation As Single = stationStarts(i)
                    Dim endStation As Single = stationEnds(i)
                    Dim cellList As List(Of MeshFV2D.ProfileCellRange) = Nothing
                    If tmp.TryGetValue(bcID, cellList) = False Then
                        cellList = New List(Of MeshFV2D.ProfileCellRange)
                        tmp(bcID) = cellList
                    End If
                    cellList.Add(New MeshFV2D.ProfileCellRange(cellIdx, startStation, endStation))
                Next
                ' A feature with no rows in the table keeps whatever list its row already had.
                For Each kvp In tmp
                    SetCellList(kvp.Key, kvp.Value)
                Next
            End If
            ' The face tables are read whether or not the cell table exists; external is read
            ' before internal.
            TryLoadFaceConnectivity(hr, HDFExternalFaceListDataset)
            TryLoadFaceConnectivity(hr, HDFInternalFaceListDataset)
        Catch ex As Exception
            'Legacy geometry file - these map pro1file metadata tables will not exist. We deal with the case of their absence in the ComputedConnectivity routine.
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Same grouping as the cell table, but for face ranges. WriteFacesConnectivity places each
    ''' feature in exactly one of the two face tables, so the internal pass does not overwrite a
    ''' list set by the external pass for the same feature.
    ''' </summary>
    Private Sub TryLoadFaceConnectivity(hr As H5Reader, dataset As String)
        If hr.ExistsAsDataset(dataset) Then
            Dim data As Dictionary(Of CompoundFieldDefinition, Array) = hr.ReadCompoundElements(dataset)
            Dim tmp As New Dictionary(Of Integer, List(Of MeshFV2D.ProfileFaceRange))
            Dim nItems As Integer = data.First.Value.Length
            Dim bcIDs() As Integer = data.First(Function(kvp) kvp.Key.Name = "BC Line ID").Value
            Dim faceIndices() As Integer = data.First(Function(kvp) kvp.Key.Name = "Face Index").Value
            Dim fpStartIndices() As Integer = data.First(Function(kvp) kvp.Key.Name = "FP Start Index").Value
            Dim fpEndIndices() As Integer = data.First(Function(kvp) kvp.Key.Name = "FP End Index").Value
            Dim stationStarts() As Single = data.First(Function(kvp) kvp.Key.Name = "Station Start").Value
            Dim stationEnds() As Single = data.First(Function(kvp) kvp.Key.Name = "Station End").Value
            For i As Integer = 0 To nItems - 1
                Dim bcID As Integer = bcIDs(i)
                Dim faceIdx As Integer = faceIndices(i)
                Dim fpStartIdx As Integer = fpStartIndices(i)
                Dim fpEndIdx As Integer = fpEndIndices(i)
                Dim startStation As Single = stationStarts(i)
                Dim endStation As Single = stationEnds(i)
                Dim faceList As List(Of MeshFV2D.ProfileFaceRange) = Nothing
                If tmp.TryGetValue(bcID, faceList) = False Then
                    faceList = New List(Of MeshFV2D.ProfileFaceRange)
                    tmp(bcID) = faceList
                End If
                faceList.Add(New MeshFV2D.ProfileFaceRange(faceIdx, fpStartIdx, fpEndIdx, startStation, endStation))
            Next
            For Each kvp In tmp
                SetFaceList(kvp.Key, kvp.Value)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Any change marks connectivity as not computed; only additions also get a generated unique
    ''' name, which is flagged as a default name.
    ''' </summary>
    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        _computedConnectivity = False
        If args.ChangeType = FeatureChangedType.FeatureAdded Then
            For Each Idx As Integer In args.FeatureIndicesChanged
                SetupNewBCLine(Idx)
            Next
        End If
    End Sub
    Private Sub SetupNewBCLine(Idx As Integer)
        SetUniqueFeatureName(Idx)
        SetIsDefaultName(Idx, True)
    End Sub
    ''' <summary>
    ''' Writes the Name column directly and clears the default-name flag, so names that are set
    ''' explicitly, including streamed ones, are not treated as generated.
    ''' </summary>
    Public Overrides Sub SetFeatureName(fid As Integer, newName As String)
        FeatureRow(fid).Item("Name") = newName
        SetIsDefaultName(fid, False)
    End Sub
    Public Function GetIsDefaultName(fid As Integer) As Boolean
        Return FeatureTable.GetBoolean(fid, sIsDefaultName)
    End Function
    Public Sub SetIsDefaultName(fid As Integer, value As Boolean)
        FeatureRow(fid).Item(sIsDefaultName) = value
    End Sub

    ''' <summary>
    ''' The table is copied, so the new layer does not share rows with the source; the geometry is
    ''' not set here, so members that reach Geometry need the other constructor.
    ''' </summary>
    Public Sub New(overrideDT As DataTable)
        MyBase.New("Boundary Condition Lines")
        OverrideFeatureTable(overrideDT.Copy)
    End Sub
    ''' <summary>
    ''' Rows come across through the copied table, and every editable feature is then replaced by
    ''' its own Save result; features that are not editable are left as they were copied.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim newLayer = New RASBoundaryConditionLines(FeatureTable)
        For i As Integer = 0 To FeatureCount() - 1
            Dim existingFeature = Feature(i)
            If TypeOf existingFeature Is IEditableFeature Then
                newLayer.SetFeature(i, DirectCast(existingFeature, IEditableFeature)?.Save)
            End If
        Next
        Return newLayer
    End Function

    ''' <summary>
    ''' A reloaded table may hold different lines, so connectivity is marked as not computed.
    ''' </summary>
    Protected Overrides Sub OnFeatureTableLoaded()
        MyBase.OnFeatureTableLoaded()
        _computedConnectivity = False
    End Sub

    ''' <summary>
    ''' Returns Nothing when the stored area name matches no 2D flow area, which includes lines
    ''' connected to a storage area.
    ''' </summary>
    Public Function TryGetAssociatedMesh(fid As Integer) As MeshFV2D
        Dim fidSA As Integer = Geometry.D2FlowArea.GetFeatureByName(GetSA2DName(fid))
        If fidSA = -1 Then Return Nothing
        Return Geometry.D2FlowArea.Mesh(fidSA)
    End Function

    Private _computedConnectivity As Boolean = False
    ''' <summary>
    ''' Recomputes only when NeedToRecompute allows it; otherwise it returns True without any work.
    ''' The decision rests only on those three checks, so each call that passes them recomputes and
    ''' rewrites the HDF tables.
    ''' </summary>
    Public Function EnsureConnectivity(Optional prog As ProgressReporter = Nothing) As Boolean
        If prog Is Nothing Then prog = ProgressReporter.None
        If NeedToRecompute() Then
            Return ComputeConnectivity(prog)
        End If
        Return True
    End Function


    ''' <summary>
    ''' No features, a result file or no 2D flow areas all mean there is nothing to compute.
    ''' </summary>
    Private Function NeedToRecompute() As Boolean
        If FeatureCount() = 0 Then Return False
        If Geometry.IsResultFile Then Return False
        If Geometry.D2FlowArea.FeatureCount() = 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Returns the per-cell flow matrix, or Nothing when this is not a result file or no dataset is
    ''' found; the cell indices are read but dropped.
    ''' </summary>
    Public Function ReadSegmentedFlowHydrograph(fid As Integer,
                                               Optional outputBlock As String = "") As Single(,) Implements IFlowHydrograph.ReadSegmentedFlowHydrograph

        Dim data(,) As Single = Nothing
        Dim cells() As Integer = Nothing
        ReadFlowHydrographPerCell(fid, data, cells, outputBlock)
        Return data
    End Function
    ''' <summary>
    ''' Sums each row of the per-cell matrix across its second dimension. For example, the rows
    ''' [1,2], [3,4] and [5,6] give [3,7,11]. Returns Nothing when this is not a result file, when
    ''' the source file is missing or when no dataset is found.
    ''' </summary>
    Public Function ReadAggregatedFlowHydrograph(fid As Integer,
                                                        Optional outputBlock As String = "") As Single() Implements IFlowHydrograph.ReadAggregatedFlowHydrograph
        If Geometry.IsResultFile = False Then Return Nothing
        If SourceFileExists = False Then Return Nothing
        Dim data(,) As Single = ReadSegmentedFlowHydrograph(fid, outputBlock)
        If data Is Nothing Then Return Nothing
        Dim ans(data.GetLength(0) - 1) As Single
        For i As Integer = 0 To ans.Length - 1
            Dim sum As Single = 0
            For j As Integer = 0 To data.GetLength(1) - 1
                sum += data(i, j)
            Next
            ans(i) = sum
        Next
        Return ans
    End Function
    ''' <summary>
    ''' Returns 0 when there is no geometry or no results attached.
    ''' </summary>
    Public Function GetOutputTimestepInSeconds(Optional outputBlock As String = "") As Single Implements IFlowHydrograph.GetOutputTimestepInSeconds
        If Geometry Is Nothing OrElse Geometry.Results Is Nothing Then Return 0
        Return Geometry.Results.GetOutputTimestepInSeconds(outputBlock)
    End Function
    ''' <summary>
    ''' With a named output block, the current dataset path has "Base Output" replaced and there is
    ''' no fallback. With an empty block, the current path is tried first, then the older layout
    ''' keyed by area name and line name. The "Cells" attribute is optional, and cells keeps the
    ''' caller's value when it is absent.
    ''' </summary>
    Private Function ReadFlowHydrographPerCell(fid As Integer,
                                               ByRef data(,) As Single,
                                               ByRef cells() As Integer,
                                               Optional outputBlock As String = "") As Boolean
        If Geometry.IsResultFile = False Then Return False
        Using rf As New H5Reader(Geometry.Results.SourceFilename)
            Dim ds As String = ""
            If String.IsNullOrEmpty(outputBlock) = False Then
                ds = ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FlowBoundaryConditionPerCell(GetFeatureName(fid)).Replace("Base Output", outputBlock)
            Else
                ds = ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FlowBoundaryConditionPerCell(GetFeatureName(fid))
                If rf.ExistsAsDataset(ds) = False Then
                    ds = ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FlowBoundaryConditionPerCell_Old(GetSA2DName(fid), GetFeatureName(fid))
                End If
            End If
            If rf.ExistsAsDataset(ds) Then
                rf.ReadDataset(ds, data)
                If rf.ExistsAsAttribute(ds, "Cells") Then rf.ReadAttribute(ds, "Cells", cells)
                Return True
            Else
                Return False
            End If
        End Using
    End Function
    ''' <summary>
    ''' Same path rules as ReadFlowHydrographPerCell, but for the per-cell stage dataset, and it
    ''' gives no success result.
    ''' </summary>
    Private Sub ReadStageHydrographPerCell(fid As Integer,
                                           ByRef data(,) As Single,
                                           ByRef cells() As Integer,
                                           Optional outputBlock As String = "")
        If Geometry.IsResultFile = False Then Return
        Using rf As New H5Reader(Geometry.Results.SourceFilename)
            Dim ds As String = ""
            If String.IsNullOrEmpty(outputBlock) = False Then
                ds = ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.StageBoundaryConditionPerCell(GetFeatureName(fid)).Replace("Base Output", outputBlock)
            Else
                ds = ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.StageBoundaryConditionPerCell(GetFeatureName(fid))
                If rf.ExistsAsDataset(ds) = False Then
                    ds = ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.StageBoundaryConditionPerCell_Old(GetSA2DName(fid), GetFeatureName(fid))
                End If
            End If
            If rf.ExistsAsDataset(ds) Then
                rf.ReadDataset(ds, data)
                If rf.ExistsAsAttribute(ds, "Cells") Then rf.ReadAttribute(ds, "Cells", cells)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Column 0 of the base BC dataset is the stage, and its units come from the "Stage" attribute,
    ''' defaulting to "". When ReadBCL passes its default "Base Output", the Replace leaves the path
    ''' unchanged.
    ''' </summary>
    Private Function TryReadStageHydrograph(fid As Integer,
                                         ByRef data() As Single,
                                         ByRef units As String,
                                         Optional outputBlock As String = "") As Boolean
        If Geometry.IsResultFile = False Then Return False
        Using rf As New H5Reader(Geometry.Results.SourceFilename)
            Dim ds As String = ""
            If String.IsNullOrEmpty(outputBlock) = False Then
                ds = ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.BoundaryConditionBase(GetFeatureName(fid)).Replace("Base Output", outputBlock)
            Else
                ds = ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.BoundaryConditionBase(GetFeatureName(fid))
            End If

            If rf.ExistsAsDataset(ds) Then
                rf.ReadColumn(ds, 0, data)
                units = rf.TryReadStringAttributeScalar(ds, "Stage", "")
                Return True
            End If
            Return False
        End Using
    End Function
    ''' <summary>
    ''' Same path as TryReadStageHydrograph, but it reads column 1 as the flow, with units from the
    ''' "Flow" attribute; data stays unchanged when the dataset is missing.
    ''' </summary>
    Private Sub ReadFlowHydrograph(fid As Integer,
                                   ByRef data() As Single,
                                   ByRef units As String,
                                   Optional outputBlock As String = "")
        If Geometry.IsResultFile = False Then Return
        Using rf As New H5Reader(Geometry.Results.SourceFilename)
            Dim ds As String = ""
            If String.IsNullOrEmpty(outputBlock) = False Then
                ds = ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.BoundaryConditionBase(GetFeatureName(fid)).Replace("Base Output", outputBlock)
            Else
                ds = ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.BoundaryConditionBase(GetFeatureName(fid))
            End If
            If rf.ExistsAsDataset(ds) Then
                rf.ReadColumn(ds, 1, data)
                units = rf.TryReadStringAttributeScalar(ds, "Flow", "")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Returns Nothing only when no results are attached. Otherwise it always returns two
    ''' variables, Stage then Flow, whose arrays stay Nothing when the file is not a result file or
    ''' the dataset is absent.
    ''' </summary>
    Public Function ReadBCL(fid As Integer,
                           Optional outputBlock As String = "Base Output") As List(Of TimeSeriesVariable)
        If Geometry.Results Is Nothing Then Return Nothing
        Dim ans As New List(Of TimeSeriesVariable)
        Dim s() As Single = Nothing
        Dim q() As Single = Nothing
        Dim stageUnits As String = ""
        Dim flowUnits As String = ""
        TryReadStageHydrograph(fid, s, stageUnits, outputBlock)
        ReadFlowHydrograph(fid, q, flowUnits, outputBlock)
        Dim stage = New TimeSeriesVariable("Stage", stageUnits, s)
        ans.Add(stage)
        Dim flow = New TimeSeriesVariable("Flow", flowUnits, q)
        ans.Add(flow)
        Return ans
    End Function
    ''' <summary>
    ''' Reads the same base datasets, with "Base Output" in the path swapped for this output block.
    ''' </summary>
    Public Function ReadBCL_DSSHydrograph(fid As Integer) As List(Of TimeSeriesVariable)
        Return ReadBCL(fid, "DSS Hydrograph Output")
    End Function
    Public Function ReadBCL_DSSProfile(fid As Integer) As List(Of TimeSeriesVariable)
        Return ReadBCL(fid, "DSS Profile Output")
    End Function

    ''' <summary>
    ''' Returns "" when the area name is unset.
    ''' </summary>
    Public Function GetSA2DName(fid As Integer) As String
        Return FeatureTable.GetString(fid, "SA/2D Area", "")
    End Function
    Public Sub SetSA2DName(fid As Integer, name As String)
        FeatureRow(fid).Item("SA/2D Area") = name
    End Sub
    Public Function GetConnectionType(fid As Integer) As String
        Return FeatureTable.GetString(fid, sConnectionType, "")
    End Function
    Public Sub SetConnectionType(fid As Integer, type As String)
        FeatureRow(fid).Item(sConnectionType) = type
    End Sub

    ''' <summary>
    ''' Returns Nothing when the row holds nothing, DBNull or an object that is not a cell-range
    ''' list.
    ''' </summary>
    Public Function GetCellList(fid As Integer) As List(Of MeshFV2D.ProfileCellRange)
        Dim tmp = FeatureRow(fid).Item(sCellList)
        If tmp Is Nothing OrElse IsDBNull(tmp) Then Return Nothing
        Return TryCast(tmp, List(Of MeshFV2D.ProfileCellRange))
    End Function
    Public Sub SetCellList(fID As Integer, list As List(Of MeshFV2D.ProfileCellRange))
        FeatureRow(fID).Item(sCellList) = list
    End Sub
    Public Function GetFaceList(fid As Integer) As List(Of MeshFV2D.ProfileFaceRange)
        Dim tmp = FeatureRow(fid).Item(sFaceList)
        If tmp Is Nothing OrElse IsDBNull(tmp) Then Return Nothing
        Return TryCast(tmp, List(Of MeshFV2D.ProfileFaceRange))
    End Function
    Public Sub SetFaceList(fID As Integer, list As List(Of MeshFV2D.ProfileFaceRange))
        FeatureRow(fID).Item(sFaceList) = list
    End Sub

    ''' <summary>
    ''' Set only for external lines and storage-area lines by ComputeSetMeshConnectionElements;
    ''' AppendLengthsToAttributeTable prefers it over the line itself.
    ''' </summary>
    Public Function GetMeshPerimPolyline(fid As Integer) As Polyline
        Dim tmp = FeatureRow(fid).Item(sMeshPerimPolyline)
        If tmp Is Nothing OrElse IsDBNull(tmp) Then Return Nothing
        Return TryCast(tmp, Polyline)
    End Function
    Public Sub SetMeshPerimPolyline(fID As Integer, pline As Polyline)
        FeatureRow(fID).Item(sMeshPerimPolyline) = pline
    End Sub


    ''' <summary>
    ''' Event-handler form: runs the compute under a wait cursor with debug-print progress, then
    ''' replots, whatever the result.
    ''' </summary>
    Private Sub ComputeConnectivity(sender As Object, e As EventArgs)
        Using New WaitCursor(SharedData.RasMapper)
            ComputeConnectivity(ProgressReporter.DebugPrint)
        End Using
        SharedData.RASMapperReplot(Nothing)
    End Sub

    ''' <summary>
    ''' Two phases. First every feature is validated and every problem is reported; a failing
    ''' feature does not stop the loop, so all errors show at once. Only if all pass are the hidden
    ''' columns filled and written. Zero features returns True without touching the file.
    ''' </summary>
    Public Function ComputeConnectivity(Optional prog As ProgressReporter = Nothing) As Boolean
        'If we are looking at a result file, then we need to open it as write.
        'this function is used both in the geometry layer and in the geometry preprocessor.
        Try
            If prog Is Nothing Then prog = ProgressReporter.None
            If FeatureCount() = 0 Then Return True
            Console.WriteLine("LAYER=" & Name)

            Dim d2flowArea As RASD2FlowArea = Geometry.D2FlowArea
            If d2flowArea Is Nothing Then prog.ReportError("Mesh Feature Layer failed to load. Please recompute this Geometry.") : Return False
            Dim storageArea As RASStorageArea = Geometry.StorageArea
            If storageArea Is Nothing Then prog.ReportError("Storage Area Feature Layer failed to load. Please recompute this Geometry.") : Return False
            ' Lines are only meaningful when at least one 2D flow area or storage area exists to
            ' connect to.
            If storageArea.FeatureCount + d2flowArea.FeatureCount = 0 Then prog.ReportError("There are no 2D Flow Areas or Storage Areas in this Geometry. Boundary Condition Lines are invalid if they cannot connect to one of these hydraulic elements.") : Return False
            'Iterate over all features. Make sure that the feature has a proper vertex count. Make sure that the connection type to the Mesh matches where the BC Line is located (i.e. don't accidentally say that a BC Line is Internal when it is out side the Mesh).
            Dim allValid As Boolean = True
            For fid = 0 To FeatureCount() - 1
                Dim PLine As Polyline = GetPolyline(fid)
                Dim id As String = "BC Line " & GetFeatureName(fid).InSingleQuotes
                If RasMapperLib.Polyline.IsValidPolyline(PLine) = False Then
                    prog.ReportError(id & " is not a valid Polyline.") : allValid = False : Continue For
                End If
                Dim connectionType As String = GetConnectionType(fid)
                ' The emptiness test comes first because the value may be empty; any type other
                ' than External or Internal is rejected.
                If String.IsNullOrEmpty(connectionType) OrElse (connectionType.RoughlyEquals("External") = False AndAlso connectionType.RoughlyEquals("Internal") = False) Then
                    prog.ReportError(id & " has an associated connection type of " & connectionType.InSingleQuotes & ", which is invalid.") : allValid = False : Continue For
                End If
                Dim connectedSA2DName As String = GetSA2DName(fid)
                Dim connectedMeshFid As Integer = d2flowArea.GetFeatureByName(connectedSA2DName)

                ' A line tied to a storage area needs no mesh checks, so it passes once the name
                ' is found.
                If connectedMeshFid = -1 Then
                    If storageArea.GetFeatureByName(connectedSA2DName) = -1 Then
                        prog.ReportError(id & " is associated with " & connectedSA2DName.InSingleQuotes & ", which is not a valid 2D Flow Area or Storage Area.")
                        allValid = False
                        Continue For
                    End If
                    Continue For
                End If
                Dim MeshArea As MeshFV2D = d2flowArea.Mesh(connectedMeshFid)
                If MeshArea Is Nothing OrElse MeshArea.IsComplete = False Then
                    prog.ReportError(id & " is associated with 2D Flow Area " & connectedSA2DName.InSingleQuotes & ", which was not successfully created or saved.")
                    allValid = False : Continue For
                End If

                Dim perimeter As Polygon = MeshArea.Perimeter
                ' The same TIN of the perimeter is shared by both inside/outside tests below.
                Dim tin As DevelopmentTin = PolygonFeatureLayer.ComputeDevelopmentTIN(perimeter)

                ' Here the faces crossed are used only to measure the size of the cells near the
                ' line, not to store connectivity.
                Dim facesCrossed As List(Of Tuple(Of Integer, Boolean)) = MeshArea.FacesAlongPolyline(PLine)
                Dim sum As Double = 0
                Dim nCells As Integer = 0
                For Each tup In facesCrossed
                    Dim thisFaceIdx As Integer = tup.Item1
                    Dim thisFace As Mesh.Face = MeshArea.Faces(thisFaceIdx)
                    Dim idA As Integer = thisFace.cellA
                    Dim idB As Integer = thisFace.cellB
                    ' A cell index of -1 means that side of the face has no cell; a cell that
                    ' borders two crossed faces is counted twice.
                    If idA <> -1 Then sum += MeshArea.CellPolygonArea(idA) : nCells += 1
                    If idB <> -1 Then sum += MeshArea.CellPolygonArea(idB) : nCells += 1
                Next
                If nCells = 0 Then
                    prog.ReportError(id & " could not find any nearby faces on 2D Flow Area " & d2flowArea.GetFeatureName(connectedMeshFid).InSingleQuotes)
                    allValid = False : Continue For
                End If
                ' The tolerance is a tenth of the square root of the mean cell area, roughly a
                ' tenth of a typical cell width. For example, one face between cells of area 100
                ' and 400 gives 500 / 2 = 250, sqrt ≈ 15.81, so the tolerance is ≈ 1.58.
                Dim smallNumber As Double = 0.1 * Math.Sqrt(sum / nCells)
                'Now we need to establish inside or outside.

                If PLine.RoughlyFollowsOrIsOutside(perimeter, smallNumber, tin) Then
                    ' Following or lying outside the perimeter means External, so it is an error
                    ' only when the line is listed as Internal.
                    If connectionType.RoughlyEquals("Internal") Then prog.ReportError(id & " appears to be an External boundary condition for 2D Flow Area " & d2flowArea.GetFeatureName(connectedMeshFid).InSingleQuotes & " but is listed as Internal. If this BC Line is intended to be Internal, please move it inside the boundary.") : allValid = False
                ElseIf PLine.IsStrictlyInside(perimeter, smallNumber, tin) Then
                    ' Lying strictly inside means Internal, so it is an error only when the line
                    ' is listed as External.
                    If connectionType.RoughlyEquals("External") Then prog.ReportError(id & " appears to be an Internal boundary condition for 2D Flow Area " & d2flowArea.GetFeatureName(connectedMeshFid).InSingleQuotes & " but is listed as External.. If this BC Line is intended to be External, please move it outside the boundary.") : allValid = False
                Else
                    ' A line that crosses the perimeter fits neither case and is always an error.
                    prog.ReportError(id & " intersects the perimeter of 2D Flow Area " & d2flowArea.GetFeatureName(connectedMeshFid).InSingleQuotes & ". This is not allowed in GARNEMEX-RAS: if this is an external BC Line, then it must be entirely outside the 2D Area Perimeter." &
                                     "If this is an internal BC Line, it must be entirely inside the Perimeter.")
                    allValid = False
                End If
            Next
            ' One bad feature stops everything before any HDF write, so the hidden columns and
            ' tables are left as they were.
            If allValid = False Then
                Return False
            End If
            ' The order matters: the hidden columns must be filled before the writers read them,
            ' and AppendLengthsToAttributeTable relies on the perimeter polylines set in that
            ' step.
            Using FeatureReloadBlock As New FeatureTableReloadSuppressor(Me)
                Using hw As New H5Writer(SourceFilename)
                    ComputeSetMeshConnectionElements() 'This is half using the raw data from the model and inferring the rest from it
                    WriteCellsConnectivity(hw)
                    WriteExternalFacesConnectivity(hw)
                    WriteInternalFacesConnectivity(hw)
                    AppendLengthsToAttributeTable(hw)
                End Using
            End Using

            Return allValid

        Catch ex As Exception
            ' Any exception is reported to both the application and the progress reporter, and the
            ' call returns False.
            SharedData.ReportMessage("Error computing BC Lines connectivity", False, False)
            prog.ReportError("Error computing BC Lines connectivity")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For each valid line, fills the hidden columns from the area it connects to. For a storage
    ''' area, the stored polyline is the stretch of the area boundary between the points nearest the
    ''' line's start and end, taken through the point nearest its midpoint. For a mesh, Internal
    ''' lines get the cells under them and the face ranges they cross, while External lines get the
    ''' perimeter faces and the matching perimeter polyline. Lines with any other type, or an
    ''' incomplete mesh, keep their old values.
    ''' </summary>
    Private Sub ComputeSetMeshConnectionElements()
        For fid As Integer = 0 To FeatureCount() - 1
            Dim PLine As Polyline = GetPolyline(fid)
            If PLine.IsValid = False Then Continue For
            Dim connectedSA2DName As String = GetSA2DName(fid)
            'Find our Mesh.
            Dim connectedMeshFid As Integer = Geometry.D2FlowArea.GetFeatureByName(connectedSA2DName)
            If connectedMeshFid = -1 Then

                Dim storageAreaFid As Integer = Geometry.StorageArea.GetFeatureByName(connectedSA2DName)
                If storageAreaFid <> -1 Then
                    Try
                        Dim poly As Polygon = Geometry.StorageArea.Polygon(storageAreaFid)
                        If poly Is Nothing OrElse poly.IsValid = False Then Continue For
                        Dim startPt As PointM = PLine.FirstPointM
                        Dim nearestPtOnStartSide As PointOnPolyline = poly.NearestPointOnPolyline(startPt)
                        Dim innerPt As PointM = PLine.Midpoint.PointM
                        Dim nearestPtOnMiddleSide As PointOnPolyline = poly.NearestPointOnPolyline(innerPt)
                        Dim endPt As PointM = PLine.LastPointM
                        Dim nearestPtOnEndSide As PointOnPolyline = poly.NearestPointOnPolyline(endPt)
                        ' If the nearest midpoint lies on the counterclockwise run from start to
                        ' end, that run is used directly; otherwise the counterclockwise run from
                        ' end to start is reversed, so the result always runs from the line's
                        ' start to its end.
                        If poly.IsPointBetweenCCW(nearestPtOnStartSide, nearestPtOnMiddleSide, nearestPtOnEndSide) = False Then
                            SetMeshPerimPolyline(fid, poly.PolylineSubsection(nearestPtOnEndSide, nearestPtOnStartSide).Reverse)
                        Else
                            SetMeshPerimPolyline(fid, poly.PolylineSubsection(nearestPtOnStartSide, nearestPtOnEndSide)) 'The polyline from start to end that runs in the Counter-Clockwise Direction
                        End If
                    Catch ex As Exception
                    End Try
                End If
                Continue For
            End If
            Dim mesh As MeshFV2D = Geometry.D2FlowArea.Mesh(connectedMeshFid)
            If mesh Is Nothing OrElse mesh.IsComplete = False Then Continue For

            If ConnectionTypeIsInternal(fid) Then
                'First task: find the cells underneath this BCLine.
                SetCellList(fid, mesh.CellsUnderPolyline(PLine, True))
                Dim facesCrossed As List(Of Tuple(Of Integer, Boolean)) = mesh.FacesAlongPolyline(PLine)
                Dim faceList As List(Of MeshFV2D.ProfileFaceRange) = mesh.ConvertFaceTuplesToProfileFaceRange(facesCrossed)
                SetFaceList(fid, faceList)
            ElseIf ConnectionTypeIsExternal(fid) Then
                Dim perimPline As Polyline = Nothing
                SetFaceList(fid, mesh.PerimeterFacesAlongPolyline(PLine, perimPline))
                SetMeshPerimPolyline(fid, perimPline)
            End If

        Next
    End Sub
    ''' <summary>
    ''' Measures the distance from the line's first point to the boundary of every storage area and
    ''' every mesh perimeter, and keeps the nearest. The test is strictly less than, so on a tie the
    ''' earlier match wins, and storage areas are checked first. layerFid is untouched and the
    ''' result is False when there are no areas.
    ''' </summary>
    Public Function TryGetNearestSA2D(fid As Integer,
                                      ByRef layer As FeatureLayer,
                                      ByRef layerFid As Integer
                                      ) As Boolean
        layer = Nothing
        'Iterate over both storage areas and the mesh area. Find the one closest to the start of our flow change line
        Dim PLine As Polyline = GetPolyline(fid)
        Dim pt1 As PointM = PLine.FirstPointM
        Dim SADist As Double = Double.MaxValue

        For fidSA = 0 To Geometry.StorageArea.FeatureCount() - 1
            'Get the polygon associated with this storage area.
            Dim PolySA As Polygon = Geometry.StorageArea.Polygon(fidSA)
            Dim dist1 As Double
            PolySA.NearestPointOnPolyline(pt1, dist1)
            If dist1 < SADist Then
                SADist = dist1
                layer = Geometry.StorageArea
                layerFid = fidSA
            End If
        Next
        For fidPerim = 0 To Geometry.MeshPerimeters.FeatureCount() - 1
            Dim PolySA As Polygon = Geometry.MeshPerimeters.Polygon(fidPerim)
            Dim dist1 As Double
            PolySA.NearestPointOnPolyline(pt1, dist1)
            If dist1 < SADist Then
                SADist = dist1
                layer = Geometry.MeshPerimeters
                layerFid = fidPerim
            End If
        Next

        Return layer IsNot Nothing
    End Function
    ''' <summary>
    ''' A storage area is always External. For a mesh, the line is Internal as soon as one cell
    ''' under it is not a perimeter cell, and External when there are no cells under it or only
    ''' perimeter cells. Returns False, with an empty type, when the polyline is invalid, the name
    ''' resolves to nothing or the mesh is incomplete.
    ''' </summary>
    Public Function TryComputeInternalOrExternal(fid As Integer, ByRef connectionType As String) As Boolean
        connectionType = ""
        'Get the associated mesh
        Dim Pline As Polyline = GetPolyline(fid)
        If Pline.IsValid = False Then Return False
        Dim sa2dName As String = GetSA2DName(fid)
        Dim sa As Integer = Geometry.D2FlowArea.GetFeatureByName(sa2dName)
        If sa = -1 Then
            sa = Geometry.StorageArea.GetFeatureByName(sa2dName)
            If sa = -1 Then Return False
            connectionType = "External"
            Return True
        End If
        Dim mesh As MeshFV2D = Geometry.D2FlowArea.Mesh(sa)
        If mesh Is Nothing OrElse mesh.IsComplete = False Then Return False
        Dim facesIntermediate As List(Of MeshFV2D.ProfileCellRange) = mesh.CellsUnderPolyline(Pline, True)
        If facesIntermediate.Count = 0 Then
            connectionType = "External"
            Return True
        End If

        'Ok, at this point we have cells to consider. 
        'If the BC line runs through at least one cell, then it is an internal boundary condition line.
        connectionType = "External"
        For i = 0 To facesIntermediate.Count - 1
            If mesh.CellIsPerimeter(facesIntermediate(i).Cell) = False Then
                connectionType = "Internal"
                Return True
            End If
        Next
        'External BCLines are only defined if they lie entirely outside the mesh.
        Return True

    End Function

    ''' <summary>
    ''' Both checks use RoughlyEquals on the stored type; a row with neither value returns False
    ''' from both.
    ''' </summary>
    Public Function ConnectionTypeIsInternal(fid As Integer) As Boolean
        Return GetConnectionType(fid).RoughlyEquals("Internal")
    End Function
    Public Function ConnectionTypeIsExternal(fid As Integer) As Boolean
        Return GetConnectionType(fid).RoughlyEquals("External")
    End Function
    ''' <summary>
    ''' First pass counts rows, second pass fills flat arrays in the same feature order, so nItems
    ''' ends equal to nCells. The row order is by feature index, then by list order, and BC Line ID
    ''' is the feature index. With no rows, any old table is deleted, so no stale connectivity is
    ''' left behind.
    ''' </summary>
    Private Sub WriteCellsConnectivity(hw As H5Writer)
        Dim internalCellsDS As String = HDFCellListDataset
        Dim nCells As Integer = 0 'Hopefully this gets sorted out quickly.
        For fid = 0 To FeatureCount() - 1
            Dim cells As List(Of MeshFV2D.ProfileCellRange) = GetCellList(fid)
            If cells IsNot Nothing Then nCells += cells.Count
        Next

        If nCells = 0 Then
            If hw.ExistsAsDataset(internalCellsDS) Then
                hw.Delete(internalCellsDS)
            End If
            Exit Sub
        End If

        'Otherwise create a giant list which will make things really easy.
        Dim bclIDs(nCells - 1) As Integer
        Dim cellIndices(nCells - 1) As Integer
        Dim stationStarts(nCells - 1) As Single
        Dim stationEnds(nCells - 1) As Single
        Dim nItems As Integer = 0
        For fid = 0 To FeatureCount() - 1
            Dim cells As List(Of MeshFV2D.ProfileCellRange) = GetCellList(fid)
            ' External lines and lines never computed have no cell list and add no rows.
            If cells.IsNullOrEmpty Then Continue For
            For Each tuple In cells
                bclIDs(nItems) = fid
                cellIndices(nItems) = tuple.Cell
                stationStarts(nItems) = tuple.StationStart
                stationEnds(nItems) = tuple.StationEnd
                nItems += 1
            Next
        Next
        ' The field order must match the column numbers used by the writer below and the names
        ' looked up by HDFLoadConnectivityMetadata.
        Dim ft As New CompoundTypeDefinition
        ft.AddField(Of Integer)("BC Line ID")
        ft.AddField(Of Integer)("Cell Index")
        ft.AddField(Of Single)("Station Start")
        ft.AddField(Of Single)("Station End")
        hw.Create1DCompoundDataset(internalCellsDS, nCells, ft)
        Using cWriter As New CompoundWriter(hw, internalCellsDS, nCells)
            cWriter.WriteColumn(0, bclIDs)
            cWriter.WriteColumn(1, cellIndices)
            cWriter.WriteColumn(2, stationStarts)
            cWriter.WriteColumn(3, stationEnds)
        End Using
    End Sub

    Private Sub WriteExternalFacesConnectivity(hw As H5Writer)
        Dim externalCellsDS As String = HDFExternalFaceListDataset
        WriteFacesConnectivity(hw, externalCellsDS, True)
    End Sub
    Private Sub WriteInternalFacesConnectivity(hw As H5Writer)
        Dim internalCellsDS As String = HDFInternalFaceListDataset
        WriteFacesConnectivity(hw, internalCellsDS, False)
    End Sub
    ''' <summary>
    ''' A feature goes into the external table when its type is External and into the internal table
    ''' otherwise, so a type that is neither lands in the internal table. The counting pass and the
    ''' filling pass use the same filter, so the arrays are filled exactly.
    ''' </summary>
    Private Sub WriteFacesConnectivity(hw As H5Writer,
                                       dataset As String,
                                       isExternal As Boolean)
        Dim nCells As Integer = 0 'Hopefully this gets sorted out quickly for cases of geometries with no external connections.
        For fid = 0 To FeatureCount() - 1
            If ConnectionTypeIsExternal(fid) <> isExternal Then Continue For
            Dim cells As List(Of MeshFV2D.ProfileFaceRange) = GetFaceList(fid)
            If cells IsNot Nothing Then nCells += cells.Count
        Next

        If nCells = 0 Then
            If hw.ExistsAsDataset(dataset) Then
                hw.Delete(dataset)
            End If
            Exit Sub
        End If

        'Otherwise create a giant list which will make things really easy.
        Dim bclIDs(nCells - 1) As Integer
        Dim cellIndices(nCells - 1) As Integer
        Dim fpStartIdx(nCells - 1) As Integer
        Dim fpEndIdx(nCells - 1) As Integer
        Dim stationStarts(nCells - 1) As Single
        Dim stationEnds(nCells - 1) As Single
        Dim nItems As Integer = 0
        For fid = 0 To FeatureCount() - 1
            If ConnectionTypeIsExternal(fid) <> isExternal Then Continue For

            Dim faceList As List(Of MeshFV2D.ProfileFaceRange) = GetFaceList(fid)
            If faceList.IsNullOrEmpty Then Continue For
            For Each tuple In faceList
                bclIDs(nItems) = fid
                ' Despite its name, this array holds face indices, written to the "Face Index"
                ' field.
                cellIndices(nItems) = tuple.Face
                fpStartIdx(nItems) = tuple.FPStartIdx
                fpEndIdx(nItems) = tuple.FPEndIdx
                stationStarts(nItems) = tuple.StationStart
                stationEnds(nItems) = tuple.StationEnd
                nItems += 1
            Next
        Next
        Dim ft As New CompoundTypeDefinition
        ft.AddField(Of Integer)("BC Line ID")
        ft.AddField(Of Integer)("Face Index")
        ft.AddField(Of Integer)("FP Start Index")
        ft.AddField(Of Integer)("FP End Index")
        ft.AddField(Of Single)("Station Start")
        ft.AddField(Of Single)("Station End")
        hw.Create1DCompoundDataset(dataset, nCells, ft)
        Using cWriter As New CompoundWriter(hw, dataset, nCells)
            cWriter.WriteColumn(0, bclIDs)
            cWriter.WriteColumn(1, cellIndices)
            cWriter.WriteColumn(2, fpStartIdx)
            cWriter.WriteColumn(3, fpEndIdx)
            cWriter.WriteColumn(4, stationStarts)
            cWriter.WriteColumn(5, stationEnds)
        End Using
    End Sub

    ''' <summary>
    ''' Each length is taken from the perimeter polyline when one is set and valid, else from the
    ''' line itself; the array is indexed by fid, so row i of the attribute table must be feature i.
    ''' The table is then rebuilt with the Length column last.
    ''' </summary>
    Private Sub AppendLengthsToAttributeTable(hw As H5Writer)
        'The primary attribute table does not have mappings from fields to feature polygons, as 
        'they sometimes are written separately in a polygon - attribute table relationship.
        'We have to use the offset to write the lengths of the features so that they align properly..
        Dim attrTableDS As String = HDFGroupName & "/Attributes"

        If hw.ExistsAsDataset(attrTableDS) Then
            Dim lengths(FeatureCount() - 1) As Single
            For fid = 0 To FeatureCount() - 1
                'Add the lengths of each feature.
                Dim poly As Polyline = GetMeshPerimPolyline(fid)
                If poly Is Nothing OrElse poly.IsValid = False Then poly = GetPolyline(fid)
                lengths(fid) = poly.Length()
            Next

            Dim storedPrimaryTable As Dictionary(Of CompoundFieldDefinition, Array) = hw.ReadCompoundElements(attrTableDS)

            'Remove length from the flds list (we will add it back to the end after the other fields. This keeps the fields in the right position).
            Dim flds As New List(Of KeyValuePair(Of CompoundFieldDefinition, Array))
            For Each field In storedPrimaryTable
                ' Any existing Length field, matched without regard to case, is dropped so that a
                ' rerun replaces it rather than adding a second one.
                If field.Key.Name.Equals("Length", StringComparison.CurrentCultureIgnoreCase) Then Continue For
                flds.Add(field)
            Next

            ' Sorting by offset restores the stored field order. For example, fields at offsets 0,
            ' 16 and 32 plus an old Length come back in that order, followed by a fresh Length.
            flds = flds.OrderBy(Function(kvp) kvp.Key.Offset).ToList()
            Dim t = New CompoundTypeDefinition
            For Each field In flds
                t.AddField(field.Key)
            Next
            t.AddField(Of Single)("Length")
            ' The dataset is deleted and recreated because a new field cannot be added to an
            ' existing compound type in place; the columns are written in the same order the
            ' fields were added.
            hw.Delete(attrTableDS)
            hw.Create1DCompoundDataset(attrTableDS, 1024, t)
            Using cWriter = New CompoundWriter(hw, attrTableDS, FeatureCount)
                Dim colIdx = 0
                For Each field In flds
                    cWriter.WriteColumn(colIdx, field.Value)
                    colIdx += 1
                Next
                cWriter.WriteColumn(colIdx, lengths)
            End Using
        End If
    End Sub


End Class
