' Two feature layers describe gate structures stored in a geometry HDF file: a polygon layer of
' gate groups and a polyline layer of gate openings. Each group row stores the index of its parent
' structure, and each opening row stores the index of its group, so an opening's structure is
' found by going from opening to group to structure. Both layers read and write a fixed HDF group
' path, with an "Attributes" dataset holding the managed columns. Openings also store centerline
' geometry and, through EnsureConnectivity, their upstream and downstream cell lists. When group
' features move, OnFeatureChanged repoints the openings at the new group indices.
Imports H5Assist
Imports RasMapperLib.Mapping
Imports RasMapperLib.Structures
Imports Utility
Imports Utility.Progress
Imports Utility.Text.SimpleInput
Imports Storage = RasMapperLib.HDF5Storage
''' <summary>
''' Polygon layer of gate groups. Its shapes are rebuilt from the openings layer rather than stored,
''' and its rows carry the group name, the parent structure index and the hydraulic settings.
''' </summary>
Public Class GateGroupLayer
    Inherits DependentPolygonFeatureLayer
    Implements IGeometryLayer, IGroupLayer
    ''' <summary>
    ''' Explicit interface member that exposes the shared HDFGroupName constant, so callers holding
    ''' an IGeometryLayer find the same path that load and save use.
    ''' </summary>
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String = HDFGroupName Implements IGeometryLayer.HDFGroupName

#Region " Fields and Properties "
    ''' <summary>
    ''' HDFGroupName is the parent path of GateOpeningLayer.HDFGroupName, so the openings data sits
    ''' inside this group in the file.
    ''' </summary>
    Public Const sGateGroups$ = "Gate Groups", HDFGroupName = "Geometry/Structures/Gate Groups"
    ''' <summary>
    ''' Internal attribute-table column keys. The display captions are passed separately in
    ''' LoadDefaultAttributeColumns, so a key and its caption can differ, as Structure ID and Group
    ''' Name do.
    ''' </summary>
    Friend Class Cols
        Public Const StructureIdentifier$ = "Structure Identifier", StructureIndex$ = "Structure ID"
        Public Const Name$ = "Group Name"
        Public Const Width$ = "Width"
        Public Const Height$ = "Height"
        Public Const Invert$ = "Invert"
        Public Const Method$ = "Method"
        Public Const SluiceCoef$ = "Sluice Coef"
        Public Const RadialCoef$ = "Radial Coef"
        Public Const ExpTrunion$ = "Exp Trunion"
        Public Const ExpOpen$ = "Exp Open"
        Public Const ExpHead$ = "Exp Head"
        Public Const TrunionHeight$ = "Trunion Height"
        Public Const OrificeCoef$ = "Orifice Coef"
        Public Const HeadRef$ = "Head Ref"
        Public Const SpillwayShape$ = "Spillway Shape"
        Public Const WeirCoef$ = "Weir Coef"
        Public Const DesignHead$ = "Design Head"
        Public Const DesignHeight$ = "Design Height"
        Public Const UseRehbok$ = "Use Rehbok"
        Public Const UseKVC$ = "Use KVC"
        Public Const KVCMethod$ = "KVC Method"
        Public Const UserCurveSet$ = "User Curve Set"
    End Class

    Private _SimpleFeatureTypeName As String = "Group"
    Public Overrides Property SimpleFeatureTypeName As String
        Get
            Return Me._SimpleFeatureTypeName
        End Get
        Set(value As String)
            Me._SimpleFeatureTypeName = value
        End Set
    End Property
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return Me._Geometry
        End Get
    End Property

    Private _Geometry As RASGeometry
    ''' <summary>
    ''' Fixed at False with no setter, so the layer never reports itself directly editable.
    ''' </summary>
    Private _CanEdit As Boolean = False
    Public Overrides ReadOnly Property CanEdit As Boolean
        Get
            Return Me._CanEdit
        End Get
    End Property
    ''' <summary>
    ''' Fixed at True, so edit requests are handed to the parent layer instead of being handled
    ''' here.
    ''' </summary>
    Private _ForwardEditRequestsToParent As Boolean = True
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return Me._ForwardEditRequestsToParent
        End Get
    End Property
    ''' <summary>
    ''' Stored in the Method column as an Integer. GetMethod falls back to 0, so a missing value
    ''' reads as Sluice.
    ''' </summary>
    Public Enum GateGroupMethod
        Sluice = 0
        Radial = 1
        OverflowClosedTop = 2
        OverflowOpenAir = 3
        UserDefinedCurves = 4
    End Enum
#End Region

#Region " Create a New Layer "
    ''' <summary>
    ''' The base layer takes the layer name and the geometry's file. The geometry reference is kept
    ''' for the cross-layer lookups that most methods perform.
    ''' </summary>
    Public Sub New(geom As RASGeometry)
        MyBase.New(sGateGroups, geom.SourceFilename)
        Me._Geometry = geom
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ' The structure index is hidden from view but is the key that TryGetStructureIndex and
        ' UpdateAssociations use to tie a group to its structure.
        Me.AddManagedAttributeColumn(Cols.StructureIndex, "Structure ID", GetType(Integer), Nothing, DataColumnViewState.Invisible, False)
        Me.AddManagedAttributeColumn(Cols.Name, "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        Dim ColGroup As New DataColumnGroup("Culvert Information", True)
        ' Width is also the only column named in GetColumnDependecies.
        Me.AddManagedAttributeColumn(Cols.Width, "Width", GetType(Single), ColGroup, DataColumnViewState.GrayedOut, False)
        Me.AddManagedAttributeColumn(Cols.Height, "Height", GetType(Single), ColGroup, DataColumnViewState.GrayedOut, False)
        Me.AddManagedAttributeColumn(Cols.Invert, "Invert", GetType(Single), ColGroup, DataColumnViewState.GrayedOut, False)
        Me.AddManagedAttributeColumn(Cols.Method, "Method", GetType(Integer), ColGroup, DataColumnViewState.GrayedOut, False)
        '''' Coefficients column
        Dim CoefColGroup As New DataColumnGroup("Coefficients", True)
        Me.AddManagedAttributeColumn(Cols.SluiceCoef, "Sluice Coef", GetType(Single), CoefColGroup, DataColumnViewState.GrayedOut, False)
        Me.AddManagedAttributeColumn(Cols.RadialCoef, "Radial Coef", GetType(Single), CoefColGroup, DataColumnViewState.GrayedOut, False)
        Me.AddManagedAttributeColumn(Cols.ExpTrunion, "Trunion Exponent", GetType(Single), CoefColGroup, DataColumnViewState.GrayedOut, False)
        Me.AddManagedAttributeColumn(Cols.ExpOpen, "Open Exponent", GetType(Single), CoefColGroup, DataColumnViewState.GrayedOut, False)
        Me.AddManagedAttributeColumn(Cols.ExpHead, "Head Exponent", GetType(Single), CoefColGroup, DataColumnViewState.GrayedOut, False)
        Me.AddManagedAttributeColumn(Cols.OrificeCoef, "Orifice Coef", GetType(Single), CoefColGroup, DataColumnViewState.GrayedOut, False)
        Me.AddManagedAttributeColumn(Cols.HeadRef, "Head Reference", GetType(Integer), CoefColGroup, DataColumnViewState.GrayedOut, False)
        Me.AddManagedAttributeColumn(Cols.TrunionHeight, "Trunion Height", GetType(Single), CoefColGroup, DataColumnViewState.GrayedOut, False)
        Me.AddManagedAttributeColumn(Cols.SpillwayShape, "Spillway Shape", GetType(String), CoefColGroup, DataColumnViewState.GrayedOut, False)
        Me.AddManagedAttributeColumn(Cols.WeirCoef, "Weir Coef", GetType(Single), CoefColGroup, DataColumnViewState.GrayedOut, False)
        Me.AddManagedAttributeColumn(Cols.DesignHead, "Design Head", GetType(Single), CoefColGroup, DataColumnViewState.GrayedOut, False)
        Me.AddManagedAttributeColumn(Cols.DesignHeight, "Design Height", GetType(Single), CoefColGroup, DataColumnViewState.GrayedOut, False)
        Me.AddManagedAttributeColumn(Cols.UseRehbok, "Use Rehbok", GetType(Boolean), CoefColGroup, DataColumnViewState.GrayedOut, False)
        Me.AddManagedAttributeColumn(Cols.UseKVC, "Use Kindsvater Carter", GetType(Boolean), CoefColGroup, DataColumnViewState.GrayedOut, False)
        Me.AddManagedAttributeColumn(Cols.KVCMethod, "Kindsvater Carter Method", GetType(Integer), CoefColGroup, DataColumnViewState.GrayedOut, False)
        Me.AddManagedAttributeColumn(Cols.UserCurveSet, "User Curve Set", GetType(String), CoefColGroup, DataColumnViewState.GrayedOut, False)
    End Sub
#End Region

#Region " Read, Write, Update "
    Public Sub HDFLoadFeatureTable(hr As H5Assist.VB.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        If Not hr.ExistsAsGroup(HDFGroupName) Then Return
        Dim datasetPath$ = HDFGroupName & "/Attributes"
        If hr.ExistsAsDataset(datasetPath) Then
            ' The extra placeholders bring the feature count up to the dataset's row count. For
            ' example, 5 rows with 2 features already present gives nFeatures = 5 - 1 - 2 = 2, so
            ' the loop adds 3 features for a total of 5. If the layer already has 5 or more,
            ' nFeatures is -1 or less and nothing is added.
            Dim nFeatures% = CInt(hr.GetDatasetDimensions(datasetPath)(0)) - 1 - Me.FeatureCount
            For i = 0 To nFeatures
                ' Null polygons only give each stored row a feature. Group shapes come from
                ' RecomputePolygon, not from the file.
                Me.AddFeature(RasMapperLib.Polygon.NullPolygon())
            Next
            ' Runs after the placeholders are added, so every dataset row has a feature row to
            ' fill.
            Me.ReadManagedColumns(hr, datasetPath)
            For fID = 0 To Me.FeatureCount - 1
            Next
        End If
    End Sub
    Public Sub HDFSaveFeatureTable(hw As H5Assist.VB.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' An empty layer removes its HDF group instead of writing an empty table, so no stale
        ' groups are left in the file.
        If Me.FeatureCount = 0 Then
            hw.Delete(HDFGroupName)
            Return
        End If
        hw.CreateGroup(HDFGroupName)
        Me.WriteManagedColumns(hw, HDFGroupName & "/Attributes")
    End Sub

    ''' <summary>
    ''' After the base handling, each old-to-new index pair is passed to the openings layer.
    ''' Openings then keep pointing at the same group after groups are reordered or removed.
    ''' </summary>
    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        For Each map In args.GetOldNewIndexMap(Me.FeatureCount)
            Me.Geometry.GateOpenings.UpdateAssociations(fromGroupFID:=map.Item1, toGroupFID:=map.Item2)
        Next
    End Sub
#End Region

#Region " Implementation of IGeometryLayer "
    ''' <summary>
    ''' A group polygon is derived from its openings, which is why GetLayerDependencies lists the
    ''' openings layer.
    ''' </summary>
    Protected Overrides Function RecomputePolygon(fid As Integer) As Polygon
        Return Me.RecomputeGroupPolygon(Me.Geometry.GateOpenings, fid)
    End Function

    Public Overrides Sub SetFeatureName(fid As Integer, newName As String)
        Me.SetGroupName(fid, newName)
    End Sub

    Public Overrides Function GetFeatureName(fid As Integer) As String
        Return Me.GetGroupName(fid)
    End Function
    ''' <summary>
    ''' Returns -1 when the row has no structure index. Results readers and the openings layer treat
    ''' -1 as "no structure".
    ''' </summary>
    Public Function TryGetStructureIndex(fid As Integer) As Integer Implements IGroupLayer.TryGetStructureIndex
        Return Me.FeatureTable.GetInteger(fid, Cols.StructureIndex, -1)
    End Function
#End Region
    ''' <summary>
    ''' Creation is delegated to the shared IGroupLayer extension, typed to this layer. The returned
    ''' Integer is whatever that helper yields.
    ''' </summary>
    Public Function AddNewGroup(parentStructureIndex As Integer, Optional groupName As String = "") As Integer Implements IGroupLayer.AddNewGroup
        Return IGroupLayerExtensions.AddNewGroup(Of GateGroupLayer)(Me, parentStructureIndex, groupName)
    End Function

    Public Sub SetAssociatedStructure(fid As Integer, parentStructureIndex As Integer) Implements IGroupLayer.SetAssociatedStructure
        Me.SetActualStructureIndex(fid, parentStructureIndex)
    End Sub
    ''' <summary>
    ''' A from-index of -1 is ignored, so groups with no structure are not all moved onto the
    ''' target. Otherwise every group whose stored structure index equals the old value is given the
    ''' new one.
    ''' </summary>
    Public Sub UpdateAssociations(fromStructureFID As Integer, toStructureFID As Integer) Implements IGroupLayer.UpdateAssociations
        If fromStructureFID = -1 Then Return
        For fid = 0 To Me.FeatureCount - 1
            If Me.TryGetStructureIndex(fid) = fromStructureFID Then
                Me.SetActualStructureIndex(fid, toStructureFID)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Groups resolve their parent through the geometry's structures layer, which also supplies
    ''' result group names below.
    ''' </summary>
    Public Function GetAssociatedStructureLayer() As IStructureLayer Implements IGroupLayer.GetAssociatedStructureLayer

        Return Me.Geometry.Structures
    End Function

    '''' RESULTS
    Public Function ReadResultVariables(fid As Integer) As List(Of TimeSeriesVariable)
        ' Returns Nothing for a plain geometry file or for a group with no structure. Otherwise
        ' the path is the structure's result group plus "/Gate Groups/" plus this group's name, so
        ' the lookup depends on the name matching what the results file used.
        If Not Me.Geometry.IsResultFile Then Return Nothing
        Dim sIdx As Integer = Me.TryGetStructureIndex(fid)
        If sIdx < 0 Then Return Nothing
        Dim groupName$ = Me.Geometry.Structures.GetResultGroupName(sIdx) & "/Gate Groups/" & Me.GetFeatureName(fid)
        Return Me.ReadVariableUnitDataset(Me.Geometry.Results.SourceFilename, groupName)
    End Function

#Region " Results: DSS Outputs "
    Public Function ReadResultVariables_DSSHydrograph(fid As Integer) As List(Of TimeSeriesVariable)
        If Not Me.Geometry.IsResultFile Then Return Nothing
        Dim sIdx As Integer = Me.TryGetStructureIndex(fid)
        If sIdx < 0 Then Return Nothing
        Dim groupName$ = Me.Geometry.Structures.GetResultGroupName(sIdx) & "/Gate Groups/" & Me.GetFeatureName(fid)
        ' Swaps the "Base Output" segment of the structure's result path for the DSS hydrograph
        ' branch. If the path has no such segment, it is left unchanged and the base path is read.
        groupName = groupName.Replace("Base Output", "DSS Hydrograph Output")
        Return Me.ReadVariableUnitDataset(Me.Geometry.Results.SourceFilename, groupName)
    End Function

    Public Function ReadResultVariables_DSSProfile(fid As Integer) As List(Of TimeSeriesVariable)
        If Not Me.Geometry.IsResultFile Then Return Nothing
        Dim sIdx As Integer = Me.TryGetStructureIndex(fid)
        If sIdx < 0 Then Return Nothing
        Dim groupName$ = Me.Geometry.Structures.GetResultGroupName(sIdx) & "/Gate Groups/" & Me.GetFeatureName(fid)
        ' Same path construction as above, but redirected to the DSS profile branch.
        groupName = groupName.Replace("Base Output", "DSS Profile Output")
        Return Me.ReadVariableUnitDataset(Me.Geometry.Results.SourceFilename, groupName)
    End Function

#End Region

    ''' <summary>
    ''' Width is the only column reported as a dependency. Changes to the other coefficient columns
    ''' are not listed here.
    ''' </summary>
    Protected Overrides Function GetColumnDependecies() As List(Of String)
        Return {Cols.Width}.ToList()
    End Function
    ''' <summary>
    ''' Declares the openings layer as the source layer, matching RecomputePolygon's use of
    ''' GateOpenings.
    ''' </summary>
    Protected Overrides Function GetLayerDependencies() As List(Of FeatureLayer)
        Return New List(Of FeatureLayer)({Me.Geometry.GateOpenings})
    End Function

#Region " Convenience Methods and Properties "
    ''' <summary>
    ''' A missing name comes back as an empty string. Results readers then build a path ending in
    ''' "/Gate Groups/".
    ''' </summary>
    Public Function GetGroupName(fid As Integer) As String
        Return Me.FeatureTable.GetString(fid, Cols.Name, "")
    End Function
    Public Sub SetGroupName(fid As Integer, name As String)
        Me.FeatureRow(fid).Item(Cols.Name) = name
    End Sub
    ''' <summary>
    ''' Private, but reachable through the IGroupLayer interface. SetAssociatedStructure and
    ''' UpdateAssociations both write the structure link through it.
    ''' </summary>
    Private Sub SetActualStructureIndex(fid As Integer, idx As Integer) Implements IGroupLayer.SetActualStructureIndex
        Me.FeatureRow(fid).Item(Cols.StructureIndex) = idx
    End Sub

    ''' <summary>
    ''' NaN marks a width that was never set, so callers must test for NaN rather than for zero.
    ''' </summary>
    Public Function GetWidth(fid As Integer) As Single Implements IGroupLayer.GetWidth
        Return Me.FeatureTable.GetSingle(fid, Cols.Width, Single.NaN)
    End Function
    Public Sub SetWidth(fID As Integer, width As Single) Implements IGroupLayer.SetWidth
        Me.FeatureRow(fID).Item(Cols.Width) = width
    End Sub
    Public Function GetHeight(fid As Integer) As Single
        Return Me.FeatureTable.GetSingle(fid, Cols.Height, Single.NaN)
    End Function
    Public Sub SetHeight(fID As Integer, height As Single)
        Me.FeatureRow(fID).Item(Cols.Height) = height
    End Sub
    Public Function GetInvert(fid As Integer) As Single
        Return Me.FeatureTable.GetSingle(fid, Cols.Invert, Single.NaN)
    End Function
    Public Sub SetInvert(fID As Integer, inv As Single)
        Me.FeatureRow(fID).Item(Cols.Invert) = inv
    End Sub
    ''' <summary>
    ''' The stored integer is cast without a range check. A value outside 0 to 4 becomes an
    ''' undefined GateGroupMethod.
    ''' </summary>
    Public Function GetMethod(fid As Integer) As GateGroupMethod
        Return CType(Me.FeatureTable.GetInteger(fid, Cols.Method, 0), GateGroupMethod)
    End Function
    Public Sub SetMethod(fID As Integer, method As GateGroupMethod)
        Me.FeatureRow(fID).Item(Cols.Method) = method
    End Sub
    Public Function GetWeirCoef(fid As Integer) As Single
        Return Me.FeatureTable.GetSingle(fid, Cols.WeirCoef, Single.NaN)
    End Function
    Public Sub SetWeirCoef(fID As Integer, weirCoef As Single)
        Me.FeatureRow(fID).Item(Cols.WeirCoef) = weirCoef
    End Sub


#End Region

End Class
''' <summary>
''' Polyline layer of individual gate openings. Each opening stores its centerline and the index of
''' its gate group, and it owns the upstream and downstream cell connectivity written to the file.
''' </summary>
Public Class GateOpeningLayer
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer, IOpeningLayer
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String = HDFGroupName Implements IGeometryLayer.HDFGroupName
    ''' <summary>
    ''' Nested under the gate group path, so opening data lives inside the same HDF group that
    ''' GateGroupLayer deletes when it has no features.
    ''' </summary>
    Public Const sOpenings$ = "Gate Openings", HDFGroupName As String = "Geometry/Structures/Gate Groups/Openings"

    Private _SimpleFeatureTypeName As String = "Opening"
    Public Overrides Property SimpleFeatureTypeName As String
        Get
            Return Me._SimpleFeatureTypeName
        End Get
        Set(value As String)
            Me._SimpleFeatureTypeName = value
        End Set
    End Property

    ''' <summary>
    ''' Auto-property backed by _Geometry, which the constructor assigns.
    ''' </summary>
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry

    Private _CanEdit As Boolean = False
    Public Overrides ReadOnly Property CanEdit As Boolean
        Get
            Return Me._CanEdit
        End Get
    End Property
    Private _ForwardEditRequestsToParent As Boolean = True
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return Me._ForwardEditRequestsToParent
        End Get
    End Property
    ''' <summary>
    ''' Fixed at True, so the layer asks to refresh when a node is selected.
    ''' </summary>
    Private _RefreshOnNodeSelection As Boolean = True
    Public Overrides ReadOnly Property RefreshOnNodeSelection As Boolean
        Get
            Return Me._RefreshOnNodeSelection
        End Get
    End Property
    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return sOpenings
        End Get
    End Property
    ''' <summary>
    ''' Always False, so the layer keeps the name given by DefaultLayerName.
    ''' </summary>
    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            Return False
        End Get
    End Property


    Public Class Cols
        ''' <summary>
        ''' Holds the FID of the owning row in the gate group layer. UpdateAssociations rewrites it
        ''' when groups move.
        ''' </summary>
        Public Const GroupIdx$ = "Group ID"
        Public Const OpeningName$ = "Opening Name"
        Public Const Station$ = "Station"
        Public Const IsDefaultCenterline$ = "Default Centerline"
    End Class

#Region " Create a New Layer "
    ''' <summary>
    ''' The two extra True flags go to the polyline base constructor unchanged.
    ''' </summary>
    Public Sub New(geometry As RASGeometry)
        MyBase.New(sOpenings, geometry.SourceFilename, True, True)
        Me._Geometry = geometry
    End Sub
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ' Unlike the group layer's structure index, this link is shown and freely editable.
        Me.AddManagedAttributeColumn(Cols.GroupIdx, "Gate Group ID", GetType(Integer), Nothing, DataColumnViewState.FreeRange, False)
        Me.AddManagedAttributeColumn(Cols.OpeningName, "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        Me.AddManagedAttributeColumn(Cols.Station, "Station", GetType(Single), Nothing, DataColumnViewState.GrayedOut, False)
        Me.InitializeCommonStructurePolylineColumns()
        Me.AddManagedAttributeColumn(Cols.IsDefaultCenterline, "Default Centerline", GetType(Boolean), Nothing, DataColumnViewState.Invisible, False)
        ' Computed only when the table is written. The lambda reads Geometry when called, not when
        ' registered, and resolves the structure through the opening's group so the saved value
        ' follows the current group link.
        Me.AddManagedWriteOnlyAttributeColumn(Of Integer)("Structure ID", Function(fid As Integer) Geometry.GateGroups.TryGetStructureIndex(Me.TryGetGroupIndex(fid)))
    End Sub
#End Region
#Region " Save and Load "
    Protected Sub HDFLoadFeatureTable(hr As H5Assist.VB.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        If Not hr.ExistsAsGroup(HDFGroupName) Then Return
        Dim attributesDatasetPath$ = HDFGroupName & "/Attributes"
        If hr.ExistsAsDataset(attributesDatasetPath) Then
            ' Centerline geometry is read first so feature rows exist before the managed columns
            ' are filled in.
            Storage.ReadPolyFeatures(Me, hr, HDFGroupName & "/Centerline", False, False)
            Me.ReadManagedColumns(hr, attributesDatasetPath)
        End If

    End Sub
    Protected Sub HDFSaveFeatureTable(hw As H5Assist.VB.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        If Me.FeatureCount = 0 Then
            ' As in the group layer, an empty layer deletes its HDF group instead of leaving old
            ' centerlines behind.
            hw.Delete(HDFGroupName)
            Return
        End If
        hw.CreateGroup(HDFGroupName)
        ' Centerlines and attributes are written under the same group, mirroring the paths read in
        ' HDFLoadFeatureTable.
        Storage.WritePolylineFeatures(Me, hw, HDFGroupName & "/Centerline")
        Me.WriteManagedColumns(hw, HDFGroupName & "/Attributes")
    End Sub

#End Region

#Region " Plot Options "
    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim replacePlotOptions As List(Of PlotOption) = MyBase.GetStaticPlotOptions()
        ' Both plot option lists get a "Plot Width" option with False added after the base
        ' options.
        replacePlotOptions.Add(New PlotOption("Plot Width", "", False))
        Return replacePlotOptions
    End Function
    Public Overrides Function GetDefaultPlotOptions() As List(Of PlotOption)
        Dim replacePlotOptions As List(Of PlotOption) = MyBase.GetDefaultPlotOptions()
        replacePlotOptions.Add(New PlotOption("Plot Width", "", False))
        Return replacePlotOptions
    End Function
#End Region
    ''' <summary>
    ''' Convenience overload that opens a writer on the layer's own source file and disposes it when
    ''' the overload below returns.
    ''' </summary>
    Public Function EnsureConnectivity(Optional prog As ProgressReporter = Nothing) As Boolean
        If prog Is Nothing Then prog = ProgressReporter.None
        Using hw As New H5Assist.VB.H5Writer(Me.SourceFilename)
            EnsureConnectivity = Me.EnsureConnectivity(hw, prog)
        End Using
    End Function
    Public Function EnsureConnectivity(hw As H5Assist.VB.H5Writer, Optional prog As ProgressReporter = Nothing) As Boolean
        If prog Is Nothing Then prog = ProgressReporter.None
        ' Table reloads are suppressed while connectivity is computed and written, and the
        ' suppressor is disposed on both the early False return and the normal path.
        Using New FeatureTableReloadSuppressor(Me)
            ' If computing connectivity fails, False is returned before anything is written, so no
            ' cell datasets are produced.
            If Not Me.Geometry.Structures.ComputeSetConnectivity(Me, prog) Then
                Return False
            End If
            ' Each opening's upstream cell list is written with structure, group and opening ID
            ' columns. The downstream list that follows uses the same layout.
            Me.WriteCellsConnectivity(hw, HDFGroupName & "/Upstream Cells", "Structure ID", "Gate Group ID", "Opening ID", Function(fID As Integer) Me.GetUSCellList(fID))
            Me.WriteCellsConnectivity(hw, HDFGroupName & "/Downstream Cells", "Structure ID", "Gate Group ID", "Opening ID", Function(fID As Integer) Me.GetDSCellList(fID))
        End Using
        Return True
    End Function


    Public Overrides Function GetFeatureName(fid As Integer) As String
        Return Me.GetOpeningName(fid)
    End Function
    Public Overrides Sub SetFeatureName(fid As Integer, newName As String)
        Me.SetOpeningName(fid, newName)
    End Sub
    Public Function AddNewElement(parentGroupIndex As Integer, Optional elementName As String = "") As Integer Implements IOpeningLayer.AddNewElement
        Return -1
    End Function
    Public Function ShouldProcessGeospatialHwTwConnectivity(fID As Integer) As Boolean Implements IOpeningLayer.ShouldProcessGeospatialHwTwConnectivity
        ' True for editable polylines and for any opening not flagged as the default centerline.
        ' Only a non-editable default centerline is skipped.
        Return TypeOf Me.Feature(fID) Is PolylineEditable OrElse Not Me.GetIsDefaultCenterline(fID)
    End Function

    ''' <summary>
    ''' Returns -1 when no group is stored, which TryGetStructureIndex treats as unlinked.
    ''' </summary>
    Public Function TryGetGroupIndex(fid As Integer) As Integer Implements IOpeningLayer.TryGetGroupIndex
        Return Me.FeatureTable.GetInteger(fid, Cols.GroupIdx, -1)
    End Function
    Public Sub SetGroup(fid As Integer, groupFid As Integer) Implements IOpeningLayer.SetGroup
        Me.FeatureRow(fid).Item(Cols.GroupIdx) = groupFid
    End Sub
    Public Sub UpdateAssociations(fromGroupFID As Integer, toGroupFID As Integer) Implements IOpeningLayer.UpdateAssociations
        ' As in the group layer, -1 is skipped so unassigned openings are not all reassigned.
        If fromGroupFID = -1 Then Return
        For fid = 0 To Me.FeatureCount - 1
            If Me.TryGetGroupIndex(fid) = fromGroupFID Then
                Me.SetGroup(fid, toGroupFID)
            End If
        Next
    End Sub
    Public Function TryGetStructureIndex(fid As Integer) As Integer Implements IOpeningLayer.TryGetStructureIndex
        Dim gIdx As Integer = Me.TryGetGroupIndex(fid)
        ' A group index past the group layer's filtered count is treated as unlinked. For example,
        ' an index of 3 with 3 filtered groups returns -1 instead of reading past the last group.
        If gIdx = -1 OrElse gIdx >= CType(Me.GetAssociatedGroupLayer, FeatureLayer).FilteredFeatureCount Then
            Return -1
        End If

        Return GetAssociatedGroupLayer.TryGetStructureIndex(gIdx)
    End Function
    Public Function GetAssociatedGroupLayer() As IGroupLayer Implements IOpeningLayer.GetAssociatedGroupLayer
        Return Me.Geometry.GateGroups
    End Function

    Public Function GetAssociatedStructureLayer() As IStructureLayer Implements IOpeningLayer.GetAssociatedStructureLayer
        Return Me.Geometry.Structures
    End Function


    ''' <summary>
    ''' An opening's width comes from its group through the shared structure-polyline helper, not
    ''' from a column on this layer.
    ''' </summary>
    Private Function IStructurePolylineLayer_GetWidth(fID As Integer) As Single Implements IStructurePolylineLayer.GetWidth
        Return Me.GetWidthFromGroup(fID)
    End Function

    Public Function GetOpeningName(fid As Integer) As String
        Return Me.FeatureTable.GetString(fid, Cols.OpeningName, "")
    End Function
    Public Sub SetOpeningName(fid As Integer, newName As String)
        Me.FeatureRow(fid).Item(Cols.OpeningName) = newName
    End Sub

    Public Function GetIsDefaultCenterline(fid As Integer) As Boolean
        ' No default is passed, unlike the other getters, so a missing value falls to whatever
        ' GetBoolean uses by default.
        Return Me.FeatureTable.GetBoolean(fid, Cols.IsDefaultCenterline)
    End Function
    Public Sub SetIsDefaultCenterline(fid As Integer, value As Boolean)
        Me.FeatureRow(fid).Item(Cols.IsDefaultCenterline) = value
    End Sub

    Public Function GetStation(fid As Integer) As Single
        ' NaN means the station was never set, matching the convention of the width and height
        ' getters.
        Return Me.FeatureTable.GetSingle(fid, Cols.Station, Single.NaN)
    End Function
    Public Sub SetStation(fid As Integer, value As Single)
        Me.FeatureRow(fid).Item(Cols.Station) = value
    End Sub


End Class
