' Stores culvert data as two linked feature layers, each row addressed by feature index (fid).
' CulvertGroupLayer keeps one row of culvert coefficients per group; its polygons start empty and
' are rebuilt from the barrels that belong to the group. CulvertBarrelLayer keeps barrel
' centerlines, and each barrel row points to a group through "Group ID". Each group points to a
' structure through "Structure ID", so a barrel reaches its structure through its group. Both
' layers load and save their tables under HDF paths, and the barrel path sits inside the group
' path.
Imports H5Assist.VB
Imports RasMapperLib.Structures

Public Class CulvertGroupLayer
    Inherits DependentPolygonFeatureLayer
    Implements IGeometryLayer, Structures.IGroupLayer
    ''' <summary>
    ''' Exposes the shared HDF path constant through the interface. The barrel layer uses the same
    ''' pattern.
    ''' </summary>
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String = HDFGroupName Implements IGeometryLayer.HDFGroupName

    Public Const sCulvertGroups As String = "Culvert Groups"
    Public Const HDFGroupName As String = "Geometry/Structures/Culvert Groups"

    Public Overrides Property SimpleFeatureTypeName As String = "Group"
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
    ''' <summary>
    ''' Group rows cannot be edited directly in this layer. Edit requests are flagged to go to the
    ''' parent instead.
    ''' </summary>
    Public Overrides ReadOnly Property CanEdit As Boolean = False
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return sCulvertGroups
        End Get
    End Property

    Sub New(ByVal geometry As RASGeometry)
        ' The geometry argument is dereferenced for SourceFilename before it is stored, so a null
        ' geometry fails here rather than later.
        MyBase.New("Culvert Groups", geometry.SourceFilename)
        _Geometry = geometry
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ' The first string is the table column key that every getter and setter below uses. The
        ' second string is a separate label that differs from the key, for example "Name" for
        ' "Group Name".
        AddManagedAttributeColumn("Structure ID", "Structure ID", GetType(Integer), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Group Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)

        ' Shape and coefficient columns are grayed out, while the two identity columns above stay
        ' free range.
        Dim shapeGroup As New DataColumnGroup("Shape Info", True)
        AddManagedAttributeColumn("Shape ID", "Shape", GetType(Integer), shapeGroup, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("Chart ID", "Chart", GetType(Integer), shapeGroup, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("Scale ID", "Scale", GetType(Integer), shapeGroup, DataColumnViewState.GrayedOut, False)

        Dim coefGroup As New DataColumnGroup("Coefficients", True)
        AddManagedAttributeColumn("Rise", "Rise", GetType(Single), coefGroup, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("Span", "Span", GetType(Single), coefGroup, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("Barrel Length", "Length", GetType(Single), coefGroup, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("Upstream Distance", "US Distance", GetType(Single), coefGroup, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("Top Manning's n", "Mann Top", GetType(Single), coefGroup, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("Bottom Manning's n", "Mann Bottom", GetType(Single), coefGroup, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("Bottom Mann. Depth", "Depth for Bottom Mann", GetType(Single), coefGroup, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("Depth Blocked", "Depth Blocked", GetType(Single), coefGroup, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("Entrance Loss Coef.", "Entrance Loss", GetType(Single), coefGroup, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("Exit Loss Coef.", "Exit Loss", GetType(Single), coefGroup, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("Invert US", "US Invert", GetType(Single), coefGroup, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("Invert DS", "DS Invert", GetType(Single), coefGroup, DataColumnViewState.GrayedOut, False)
    End Sub

#Region "HDF"

    Protected Sub HDFLoadFeatureTable(ByVal hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        ' A missing group or a missing attributes dataset ends the load quietly and leaves the
        ' current table as it was.
        If Not hr.ExistsAsGroup(HDFGroupName) Then Exit Sub
        Dim sAttr As String = HDFGroupName & "/Attributes"
        If Not hr.ExistsAsDataset(sAttr) Then Exit Sub
        'Feature Table
        For i As Integer = 0 To CInt(hr.GetDatasetDimensions(sAttr)(0)) - 1 - FeatureCount()
            ' Groups carry no stored shape. RecomputePolygon derives the outline from the barrels,
            ' so a null polygon is enough at load time.
            Dim nullpoly As Polygon = RasMapperLib.Polygon.NullPolygon()
            AddFeature(nullpoly)
        Next

        ' Column values are read only after the features exist, so every dataset row has a feature
        ' row to land in.
        ReadManagedColumns(hr, sAttr)
    End Sub

    Protected Sub HDFSaveFeatureTable(ByVal hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' An empty layer removes its HDF group instead of writing empty datasets. The barrel path
        ' "…/Culvert Groups/Barrels" lies inside this group.
        If FeatureCount() = 0 Then
            hw.Delete(HDFGroupName)
            Exit Sub
        End If
        hw.CreateGroup(HDFGroupName)

        WriteManagedColumns(hw, HDFGroupName & "/Attributes")
    End Sub
#End Region

    ''' <summary>
    ''' The base handler runs first. Then each old-to-new index pair is passed to the barrel layer,
    ''' so barrel "Group ID" values keep pointing at the same group after groups are renumbered.
    ''' </summary>
    Protected Overrides Sub OnFeatureChanged(ByVal args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        Dim indexMap As List(Of Tuple(Of Integer, Integer)) = args.GetOldNewIndexMap(FeatureCount())
        For Each pair As Tuple(Of Integer, Integer) In indexMap
            Geometry.CulvertBarrels.UpdateAssociations(pair.Item1, pair.Item2)
        Next
    End Sub

    ''' <summary>
    ''' "Span" is the only column reported as a dependency. It is the value GetWidth reads, and the
    ''' barrels use it through GetWidthFromGroup.
    ''' </summary>
    Protected Overrides Function GetColumnDependecies() As List(Of String)
        Return {"Span"}.ToList()
    End Function

    Protected Overrides Function GetLayerDependencies() As List(Of FeatureLayer)
        Return New List(Of FeatureLayer)(New FeatureLayer() {Geometry.CulvertBarrels})
    End Function

    ''' <summary>
    ''' Builds the group outline from the barrel features, using this group's fid.
    ''' </summary>
    Protected Overrides Function RecomputePolygon(ByVal fid As Integer) As Polygon
        Return Me.RecomputeGroupPolygon(Geometry.CulvertBarrels, fid)
    End Function

    ''' <summary>
    ''' The feature name is stored in, and read from, the "Group Name" column.
    ''' </summary>
    Public Overrides Sub SetFeatureName(ByVal fid As Integer, ByVal newName As String)
        SetGroupName(fid, newName)
    End Sub

    Public Overrides Function GetFeatureName(ByVal fid As Integer) As String
        Return GetGroupName(fid)
    End Function

    Public Function AddNewGroup(ByVal parentStructureIndex As Integer, Optional ByVal groupName As String = "") As Integer Implements Structures.IGroupLayer.AddNewGroup
        Return Structures.IGroupLayerExtensions.AddNewGroup(Me, parentStructureIndex, groupName)
    End Function

    Public Sub SetAssociatedStructure(ByVal fid As Integer, ByVal parentStructureIndex As Integer) Implements Structures.IGroupLayer.SetAssociatedStructure
        SetActualStructureIndex(fid, parentStructureIndex)
    End Sub

    ''' <summary>
    ''' Moves every group linked to structure fromStructureFID so that it links to toStructureFID. A
    ''' from value of -1 is ignored, so groups with no structure are never moved in bulk. For
    ''' example, from 3 to 2 relinks all groups whose Structure ID is 3.
    ''' </summary>
    Public Sub UpdateAssociations(ByVal fromStructureFID As Integer, ByVal toStructureFID As Integer) Implements Structures.IGroupLayer.UpdateAssociations
        If fromStructureFID <> -1 Then
            For i As Integer = 0 To FeatureCount() - 1
                If TryGetStructureIndex(i) = fromStructureFID Then
                    SetActualStructureIndex(i, toStructureFID)
                End If
            Next
        End If
    End Sub

    Public Function TryGetStructureIndex(ByVal fid As Integer) As Integer Implements Structures.IGroupLayer.TryGetStructureIndex
        ' Returns -1 when the row has no value, which callers treat as "no structure".
        Return FeatureTable().GetInteger(fid, "Structure ID", -1)
    End Function

    Private Sub SetActualStructureIndex(ByVal fid As Integer, ByVal idx As Integer) Implements Structures.IGroupLayer.SetActualStructureIndex
        ' This setter is private on the class and is reachable from outside only through the
        ' IGroupLayer interface.
        FeatureRow(fid)("Structure ID") = idx
    End Sub

    Public Function GetAssociatedStructureLayer() As IStructureLayer Implements Structures.IGroupLayer.GetAssociatedStructureLayer
        Return Geometry.Structures
    End Function

    ''' <summary>
    ''' Returns Nothing unless the geometry is a result file and the group has a structure. The
    ''' dataset path joins the structure's result group, "/Culvert Groups/" and the group name, so
    ''' the stored group name must match the name used in the result file.
    ''' </summary>
    Public Function ReadResultVariables(ByVal fid As Integer) As List(Of TimeSeriesVariable)
        If Not Geometry.IsResultFile Then Return Nothing
        Dim structIdx As Integer = TryGetStructureIndex(fid)
        If structIdx < 0 Then Return Nothing
        Dim path As String = Geometry.Structures.GetResultGroupName(structIdx) & "/Culvert Groups/" & GetFeatureName(fid)
        Return ReadVariableUnitDataset(Geometry.Results.SourceFilename, path)
    End Function

    Public Function ReadResultVariables_DSSHydrograph(ByVal fid As Integer) As List(Of TimeSeriesVariable)
        If Not Geometry.IsResultFile Then Return Nothing
        Dim structIdx As Integer = TryGetStructureIndex(fid)
        If structIdx < 0 Then Return Nothing
        Dim path As String = Geometry.Structures.GetResultGroupName(structIdx) & "/Culvert Groups/" & GetFeatureName(fid)
        ' String.Replace swaps every "Base Output" segment for the hydrograph output segment. If
        ' the structure's result group name has no such segment, the path stays unchanged.
        path = path.Replace("Base Output", "DSS Hydrograph Output")
        Return ReadVariableUnitDataset(Geometry.Results.SourceFilename, path)
    End Function

    Public Function ReadResultVariables_DSSProfile(ByVal fid As Integer) As List(Of TimeSeriesVariable)
        If Not Geometry.IsResultFile Then Return Nothing
        Dim structIdx As Integer = TryGetStructureIndex(fid)
        If structIdx < 0 Then Return Nothing
        Dim path As String = Geometry.Structures.GetResultGroupName(structIdx) & "/Culvert Groups/" & GetFeatureName(fid)
        ' Uses the same path as ReadResultVariables, with the profile output segment swapped in.
        path = path.Replace("Base Output", "DSS Profile Output")
        Return ReadVariableUnitDataset(Geometry.Results.SourceFilename, path)
    End Function

    Public Function GetGroupName(ByVal fid As Integer) As String
        Return FeatureTable().GetString(fid, "Group Name", "")
    End Function
    Public Sub SetGroupName(ByVal fid As Integer, ByVal name As String)
        FeatureRow(fid)("Group Name") = name
    End Sub

    Public Function GetRiseCoef(ByVal fid As Integer) As Single
        ' Single-valued getters return NaN for a missing value. The integer getters further down
        ' return 0, and Structure ID returns -1.
        Return FeatureTable().GetSingle(fid, "Rise", Single.NaN)
    End Function
    Public Sub SetRiseCoef(ByVal fID As Integer, ByVal riseCoef As Single)
        FeatureRow(fID)("Rise") = riseCoef
    End Sub

    Public Function GetWidth(ByVal fid As Integer) As Single Implements Structures.IGroupLayer.GetWidth
        Return FeatureTable().GetSingle(fid, "Span", Single.NaN)
    End Function
    Public Sub SetWidth(ByVal fID As Integer, ByVal spanCoef As Single) Implements Structures.IGroupLayer.SetWidth
        FeatureRow(fID)("Span") = spanCoef
    End Sub

    Public Function GetLength(ByVal fid As Integer) As Single
        Return FeatureTable().GetSingle(fid, "Barrel Length", Single.NaN)
    End Function
    Public Sub SetLength(ByVal fID As Integer, ByVal length As Single)
        FeatureRow(fID)("Barrel Length") = length
    End Sub

    Public Function GetUSDistance(ByVal fid As Integer) As Single
        Return FeatureTable().GetSingle(fid, "Upstream Distance", Single.NaN)
    End Function
    Public Sub SetUSDistance(ByVal fID As Integer, ByVal uSDistance As Single)
        FeatureRow(fID)("Upstream Distance") = uSDistance
    End Sub

    Public Function GetTopMann(ByVal fid As Integer) As Single
        Return FeatureTable().GetSingle(fid, "Top Manning's n", Single.NaN)
    End Function
    Public Sub SetTopMann(ByVal fID As Integer, ByVal topMann As Single)
        FeatureRow(fID)("Top Manning's n") = topMann
    End Sub

    Public Function GetBotMann(ByVal fid As Integer) As Single
        Return FeatureTable().GetSingle(fid, "Bottom Manning's n", Single.NaN)
    End Function
    Public Sub SetBotMann(ByVal fID As Integer, ByVal botMann As Single)
        FeatureRow(fID)("Bottom Manning's n") = botMann
    End Sub

    Public Function GetDepthToUse(ByVal fid As Integer) As Single
        Return FeatureTable().GetSingle(fid, "Bottom Mann. Depth", Single.NaN)
    End Function
    Public Sub SetDepthToUse(ByVal fID As Integer, ByVal depthToUse As Single)
        FeatureRow(fID)("Bottom Mann. Depth") = depthToUse
    End Sub

    Public Function GetDepthBlocked(ByVal fid As Integer) As Single
        Return FeatureTable().GetSingle(fid, "Depth Blocked", Single.NaN)
    End Function
    Public Sub SetDepthBlocked(ByVal fID As Integer, ByVal depthBlocked As Single)
        FeatureRow(fID)("Depth Blocked") = depthBlocked
    End Sub

    Public Function GetEntranceLossCoef(ByVal fid As Integer) As Single
        Return FeatureTable().GetSingle(fid, "Entrance Loss Coef.", Single.NaN)
    End Function
    Public Sub SetEntranceLossCoef(ByVal fID As Integer, ByVal entranceLossCoef As Single)
        FeatureRow(fID)("Entrance Loss Coef.") = entranceLossCoef
    End Sub

    Public Function GetExitLossCoef(ByVal fid As Integer) As Single
        Return FeatureTable().GetSingle(fid, "Exit Loss Coef.", Single.NaN)
    End Function
    Public Sub SetExitLossCoef(ByVal fID As Integer, ByVal exitLossCoef As Single)
        FeatureRow(fID)("Exit Loss Coef.") = exitLossCoef
    End Sub

    Public Function GetInvertUS(ByVal fid As Integer) As Single
        Return FeatureTable().GetSingle(fid, "Invert US", Single.NaN)
    End Function
    Public Sub SetInvertUS(ByVal fID As Integer, ByVal invertUS As Single)
        FeatureRow(fID)("Invert US") = invertUS
    End Sub

    Public Function GetInvertDS(ByVal fid As Integer) As Single
        Return FeatureTable().GetSingle(fid, "Invert DS", Single.NaN)
    End Function
    Public Sub SetInvertDS(ByVal fID As Integer, ByVal invertDS As Single)
        FeatureRow(fID)("Invert DS") = invertDS
    End Sub

    Public Function GetShapeID(ByVal fid As Integer) As CulvertShape
        ' A missing value reads as 0, which matches no member of CulvertShape. CType converts the
        ' integer without checking it against the enum.
        Return CType(FeatureTable().GetInteger(fid, "Shape ID", 0), CulvertShape)
    End Function
    Public Sub SetShapeID(ByVal fID As Integer, ByVal shapeID As CulvertShape)
        ' The enum is stored as its integer value, for example Box becomes 2.
        FeatureRow(fID)("Shape ID") = CInt(shapeID)
    End Sub

    Public Function GetChartID(ByVal fid As Integer) As Integer
        Return FeatureTable().GetInteger(fid, "Chart ID", 0)
    End Function
    Public Sub SetChartID(ByVal fID As Integer, ByVal chartID As Integer)
        FeatureRow(fID)("Chart ID") = chartID
    End Sub

    Public Function GetScaleID(ByVal fid As Integer) As Integer
        Return FeatureTable().GetInteger(fid, "Scale ID", 0)
    End Function
    Public Sub SetScaleID(ByVal fID As Integer, ByVal scaleID As Integer)
        FeatureRow(fID)("Scale ID") = scaleID
    End Sub

    ''' <summary>
    ''' These integer values are the ones stored in the "Shape ID" column.
    ''' </summary>
    Public Enum CulvertShape As Integer
        Circle = 1
        Box = 2
        PipeArch = 3
        Ellipse = 4
        Arch = 5
        SemiCircle = 6
        LowArch = 7
        HighArch = 8
        ConspanArch = 9
    End Enum
    ''' <summary>
    ''' Holds the column keys as constants. "Shape Name", "Chart Name" and "Scale Name" are not
    ''' among the columns that LoadDefaultAttributeColumns creates.
    ''' </summary>
    Public Class Cols
        Public Const StructureIdx As String = "Structure ID"
        Public Const Name As String = "Group Name"
        Public Const ShapeID As String = "Shape ID"
        Public Const ShapeName As String = "Shape Name"
        Public Const ChartID As String = "Chart ID"
        Public Const ChartDesc As String = "Chart Name"
        Public Const ScaleID As String = "Scale ID"
        Public Const ScaleDesc As String = "Scale Name"
        Public Const Rise As String = "Rise"
        Public Const Span As String = "Span"
        Public Const Length As String = "Barrel Length"
        Public Const USDistance As String = "Upstream Distance"
        Public Const TopMann As String = "Top Manning's n"
        Public Const BotMann As String = "Bottom Manning's n"
        Public Const DepthBotMann As String = "Bottom Mann. Depth"
        Public Const DepthBlocked As String = "Depth Blocked"
        Public Const EntranceLossCoef As String = "Entrance Loss Coef."
        Public Const ExitLossCoef As String = "Exit Loss Coef."
        Public Const InvertUS As String = "Invert US"
        Public Const InvertDS As String = "Invert DS"
    End Class
End Class

Partial Public Class CulvertBarrelLayer
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer, Structures.IOpeningLayer
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String = HDFGroupName Implements IGeometryLayer.HDFGroupName
    Public Function AddNewElement(parentIndex As Integer, Optional elementName As String = "") As Integer Implements Structures.IStructurePolylineLayer.AddNewElement
        Return -1
    End Function


    Public Const sBarrels As String = "Culvert Barrels"
    Private Const sType As String = "Type"
    ''' <summary>
    ''' This path is nested inside CulvertGroupLayer.HDFGroupName, so the barrels are stored as a
    ''' child group of the culvert groups.
    ''' </summary>
    Public Const HDFGroupName As String = "Geometry/Structures/Culvert Groups/Barrels"

    Public Overrides Property SimpleFeatureTypeName As String = "Barrel"
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
    ''' <summary>
    ''' Unlike groups, barrels are editable, though edit requests are still flagged to go to the
    ''' parent.
    ''' </summary>
    Public Overrides ReadOnly Property CanEdit As Boolean = True
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True
    Public Overrides ReadOnly Property RefreshOnNodeSelection As Boolean = True

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return sBarrels
        End Get
    End Property

    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            Return False
        End Get
    End Property

    Sub New(ByVal geometry As RASGeometry)
        MyBase.New("Culvert Barrels", geometry.SourceFilename, True, True)
        _Geometry = geometry
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        AddManagedAttributeColumn("Group ID", "Culvert Group ID", GetType(Integer), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Barrel Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("US Station", "US Station", GetType(Single), Nothing, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn("DS Station", "DS Station", GetType(Single), Nothing, DataColumnViewState.GrayedOut, False)
        ' Adds the structure polyline columns shared with other opening layers, between the
        ' station columns and the centerline flag.
        Me.InitializeCommonStructurePolylineColumns()

        ' This hidden flag drives ShouldProcessGeospatialHwTwConnectivity.
        AddManagedAttributeColumn("Default Centerline", "Default Centerline", GetType(Boolean), Nothing, DataColumnViewState.Invisible, False)

        ' "Structure ID" is written but not kept in the table. On each write it is worked out from
        ' the barrel's group, so it always follows the current group link. For example, a barrel
        ' with Group ID 2, whose group has Structure ID 7, writes 7.
        AddManagedWriteOnlyAttributeColumn(Of Integer)("Structure ID",
            Function(fid) Geometry.CulvertGroups.TryGetStructureIndex(TryGetGroupIndex(fid)))
    End Sub

#Region "HDF"

    Protected Sub HDFLoadFeatureTable(ByVal hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        ' Same early exits as the group layer: with no group or no attributes dataset, nothing is
        ' loaded.
        If Not hr.ExistsAsGroup(HDFGroupName) Then Exit Sub
        Dim sAttr As String = HDFGroupName & "/Attributes"
        If Not hr.ExistsAsDataset(sAttr) Then Exit Sub
        'Feature Table
        HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroupName & "/Centerline", False, False)

        ReadManagedColumns(hr, sAttr)
    End Sub

    Protected Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' With no barrels, the barrel group is deleted instead of being written empty.
        If FeatureCount() = 0 Then
            hw.Delete(HDFGroupName)
            Exit Sub
        End If
        hw.CreateGroup(HDFGroupName)

        ' Centerlines and attributes are written as separate datasets under the same group, in the
        ' same order they are read back.
        HDF5Storage.WritePolylineFeatures(Me, hw, HDFGroupName & "/Centerline")
        'Attribute Table
        WriteManagedColumns(hw, HDFGroupName & "/Attributes")
    End Sub
#End Region


    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim l As List(Of PlotOption) = MyBase.GetStaticPlotOptions
        ' Adds a "Plot Width" option to both the static and the default option lists so the two
        ' lists match.
        l.Add(New PlotOption("Plot Width", "", False))
        Return l
    End Function
    Public Overrides Function GetDefaultPlotOptions() As List(Of PlotOption)
        Dim l As List(Of PlotOption) = MyBase.GetDefaultPlotOptions
        l.Add(New PlotOption("Plot Width", "", False))
        Return l
    End Function

    Public Function EnsureConnectivity(Optional ByVal prog As Utility.Progress.ProgressReporter = Nothing) As Boolean
        If prog Is Nothing Then prog = Utility.Progress.ProgressReporter.None()
        ' Opens a writer on the layer's own source file and disposes it when the overload below
        ' returns.
        Using hw As New H5Writer(SourceFilename)
            Return EnsureConnectivity(hw, prog)
        End Using
    End Function

    Public Function EnsureConnectivity(ByVal hw As H5Writer, Optional ByVal prog As Utility.Progress.ProgressReporter = Nothing) As Boolean
        If prog Is Nothing Then prog = Utility.Progress.ProgressReporter.None()
        ' Table reloads are suppressed while connectivity is computed and written. The Using block
        ' also ends the suppression on the early False return.
        Using New FeatureTableReloadSuppressor(Me)
            ' If the connectivity computation fails, the method returns False before either cell
            ' dataset is written.
            If Not Geometry.Structures.ComputeSetConnectivity(Me, prog) Then Return False
            ' Writes the upstream and then the downstream cell lists per barrel, keyed by
            ' structure, culvert group and barrel IDs, taking the cells from GetUSCellList and
            ' GetDSCellList.
            Me.WriteCellsConnectivity(hw, HDFGroupName & "/Upstream Cells", "Structure ID", "Culv Group ID", "Barrel ID",
                Function(fID) Me.GetUSCellList(fID))
            Me.WriteCellsConnectivity(hw, HDFGroupName & "/Downstream Cells", "Structure ID", "Culv Group ID", "Barrel ID",
                Function(fID) Me.GetDSCellList(fID))
        End Using
        Return True
    End Function

    Public Overrides Function GetFeatureName(ByVal fid As Integer) As String
        Return GetBarrelName(fid)
    End Function

    Public Overrides Sub SetFeatureName(ByVal fid As Integer, ByVal newName As String)
        SetBarrelName(fid, newName)
    End Sub

    Public Function ShouldProcessGeospatialHwTwConnectivity(ByVal fID As Integer) As Boolean Implements Structures.IOpeningLayer.ShouldProcessGeospatialHwTwConnectivity
        ' A barrel is processed when its feature is a PolylineEditable or when its centerline is
        ' not the default one. Only a default centerline that is not a PolylineEditable is
        ' skipped.
        Return TypeOf Feature(fID) Is PolylineEditable OrElse Not GetIsDefaultCenterline(fID)
    End Function

    Public Function TryGetStructureIndex(ByVal fid As Integer) As Integer Implements Structures.IOpeningLayer.TryGetStructureIndex
        Dim groupIdx As Integer = TryGetGroupIndex(fid)
        ' Returns -1 when the barrel has no group or when its Group ID is not below the group
        ' layer's filtered feature count. For example, with 3 filtered groups, a Group ID of 3
        ' gives -1 instead of an index lookup.
        If groupIdx = -1 OrElse groupIdx >= DirectCast(GetAssociatedGroupLayer(), FeatureLayer).FilteredFeatureCount() Then
            Return -1
        Else
            Return GetAssociatedGroupLayer().TryGetStructureIndex(groupIdx)
        End If
    End Function

    Public Function TryGetGroupIndex(ByVal fid As Integer) As Integer Implements Structures.IOpeningLayer.TryGetGroupIndex
        Return FeatureTable().GetInteger(fid, "Group ID", -1)
    End Function

    Public Sub SetGroup(ByVal fid As Integer, ByVal groupFid As Integer) Implements Structures.IOpeningLayer.SetGroup
        FeatureRow(fid)("Group ID") = groupFid
    End Sub

    ''' <summary>
    ''' Moves every barrel linked to group fromGroupFID so that it links to toGroupFID, and skips
    ''' -1. CulvertGroupLayer.OnFeatureChanged calls this once for each index pair.
    ''' </summary>
    Public Sub UpdateAssociations(ByVal fromGroupFID As Integer, ByVal toGroupFID As Integer) Implements Structures.IOpeningLayer.UpdateAssociations
        If fromGroupFID <> -1 Then
            For i As Integer = 0 To FeatureCount() - 1
                If TryGetGroupIndex(i) = fromGroupFID Then
                    SetGroup(i, toGroupFID)
                End If
            Next
        End If
    End Sub

    Public Function GetAssociatedGroupLayer() As Structures.IGroupLayer Implements Structures.IOpeningLayer.GetAssociatedGroupLayer
        Return Geometry.CulvertGroups
    End Function

    Public Function GetAssociatedStructureLayer() As IStructureLayer Implements Structures.IOpeningLayer.GetAssociatedStructureLayer
        Return Geometry.Structures
    End Function

    Private Function GetWidth(ByVal fID As Integer) As Single Implements Structures.IOpeningLayer.GetWidth
        ' Barrels have no span column of their own. Their width is read from the group they belong
        ' to.
        Return Me.GetWidthFromGroup(fID)
    End Function

    Public Function GetBarrelName(ByVal fid As Integer) As String
        Return FeatureTable().GetString(fid, "Barrel Name", "")
    End Function
    Public Sub SetBarrelName(ByVal fid As Integer, ByVal newName As String)
        FeatureRow(fid)("Barrel Name") = newName
    End Sub

    Public Function GetUSStation(ByVal fid As Integer) As Single
        Return FeatureTable().GetSingle(fid, "US Station", Single.NaN)
    End Function
    Public Sub SetUSStation(ByVal fID As Integer, ByVal sta As Single)
        FeatureRow(fID)("US Station") = sta
    End Sub

    Public Function GetDSStation(ByVal fid As Integer) As Single
        Return FeatureTable().GetSingle(fid, "DS Station", Single.NaN)
    End Function
    Public Sub SetDSStation(ByVal fID As Integer, ByVal sta As Single)
        FeatureRow(fID)("DS Station") = sta
    End Sub

    Public Function GetIsDefaultCenterline(ByVal fid As Integer) As Boolean
        ' Unlike the other getters, this one passes no default value to GetBoolean.
        Return FeatureTable().GetBoolean(fid, "Default Centerline")
    End Function
    Public Sub SetIsDefaultCenterline(ByVal fid As Integer, ByVal value As Boolean)
        FeatureRow(fid)("Default Centerline") = value
    End Sub

    ''' <summary>
    ''' "Structure ID" is left out because the barrel table does not keep it. It is computed when
    ''' written.
    ''' </summary>
    Public Class Cols
        Public Const GroupId As String = "Group ID"
        Public Const BarrelName As String = "Barrel Name"
        Public Const USStation As String = "US Station"
        Public Const DSStation As String = "DS Station"
        Public Const IsDefaultCenterline As String = "Default Centerline"
    End Class
End Class
