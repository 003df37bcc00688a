Imports RasMapperLib.Structures

''' <summary>
''' Pump groups of the pump stations. Each group's polygon is derived from its pumps; the group
''' links to its station by the "Pump Station ID" column, and each pump to its group by "Pump Group ID".
''' </summary>
Public Class PumpGroupLayer
    Inherits DependentPolygonFeatureLayer
    Implements IGeometryLayer, IGroupLayer

    ''' <summary>
    ''' HDFGroupName is the path in the geometry file under which this layer's Attributes table is
    ''' read and written.
    ''' </summary>
    Public Const sPumpGroups As String = "Pump Groups", HDFGroupName As String = "Geometry/Pump Stations/Pump Groups"
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String = HDFGroupName Implements IGeometryLayer.HDFGroupName

    Friend Class Cols
        ''' <summary>
        ''' Holds the fid of the parent pump station. TryGetStructureIndex reads a missing value as
        ''' -1.
        ''' </summary>
        Public Const StructureIndex As String = "Pump Station ID"
        Public Const Name As String = "Name"
        ''' <summary>
        ''' Width is the one column returned by GetColumnDependecies, and it is shown grayed out in
        ''' the table.
        ''' </summary>
        Public Const Width As String = "Width"
    End Class

    Public Overrides Property SimpleFeatureTypeName As String = "Pump Group"
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry

    Public Sub New(geom As RASGeometry)
        ' The layer shares its source file with the geometry it belongs to.
        MyBase.New(sPumpGroups, geom.SourceFilename)
        Geometry = geom
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        AddManagedAttributeColumn(Cols.StructureIndex, Cols.StructureIndex, GetType(Integer), Nothing, DataColumnViewState.Invisible, False)
        AddManagedAttributeColumn(Cols.Name, Cols.Name, GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(Cols.Width, Cols.Width, GetType(Single), Nothing, DataColumnViewState.GrayedOut, False)
    End Sub

    Public Sub HDFLoadFeatureTable(hr As H5Assist.VB.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        Dim datasetPath = HDFGroupName & "/Attributes"
        If Not hr.ExistsAsDataset(datasetPath) Then Return
        ' Group polygons are rebuilt from the pumps, so each row starts as a null polygon.
        For i = Me.FeatureCount To CInt(hr.GetDatasetDimensions(datasetPath)(0)) - 1
            ' Rows are added only from the current count upward. Example: 0 existing features and
            ' 4 stored rows add 4 null polygons, so rows already present are not duplicated.
            Me.AddFeature(RasMapperLib.Polygon.NullPolygon())
        Next
        ' The columns are read after the rows exist, so each stored row has a feature to fill.
        Me.ReadManagedColumns(hr, datasetPath)
    End Sub

    Public Sub HDFSaveFeatureTable(hw As H5Assist.VB.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' Pumps are written under this group, so only the Attributes table is replaced.
        If hw.ExistsAsDataset(HDFGroupName & "/Attributes") Then hw.Delete(HDFGroupName & "/Attributes")
        ' After the old table is removed, an empty layer writes nothing, and the group is created
        ' only when there is a table to write.
        If Me.FeatureCount = 0 Then Return
        If Not hw.ExistsAsGroup(HDFGroupName) Then hw.CreateGroup(HDFGroupName)
        Me.WriteManagedColumns(hw, HDFGroupName & "/Attributes")
    End Sub

    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        ' Each old/new fid pair re-points the pumps of a group that was renumbered or removed,
        ' keeping Pump Group IDs matched to the rows.
        For Each map In args.GetOldNewIndexMap(Me.FeatureCount)
            Me.Geometry.Pumps.UpdateAssociations(fromGroupFID:=map.Item1, toGroupFID:=map.Item2)
        Next
    End Sub

    Protected Overrides Function RecomputePolygon(fid As Integer) As Polygon
        ' A group's polygon is derived from the pumps that refer to this fid.
        Return Me.RecomputeGroupPolygon(Me.Geometry.Pumps, fid)
    End Function

    Protected Overrides Function GetColumnDependecies() As List(Of String)
        Return {Cols.Width}.ToList()
    End Function

    Protected Overrides Function GetLayerDependencies() As List(Of FeatureLayer)
        ' The pump layer is the only layer the group polygons depend on.
        Return New List(Of FeatureLayer)({Me.Geometry.Pumps})
    End Function

    Public Overrides Sub SetFeatureName(fid As Integer, newName As String)
        Me.FeatureRow(fid).Item(Cols.Name) = newName
    End Sub

    Public Overrides Function GetFeatureName(fid As Integer) As String
        Return Me.FeatureTable.GetString(fid, Cols.Name, "")
    End Function

    Public Function TryGetStructureIndex(fid As Integer) As Integer Implements IGroupLayer.TryGetStructureIndex
        ' Out-of-range fids return -1, the same value used when the column is empty.
        If fid < 0 OrElse fid >= Me.FeatureCount Then Return -1
        Return Me.FeatureTable.GetInteger(fid, Cols.StructureIndex, -1)
    End Function

    Public Function GetAssociatedStructureLayer() As IStructureLayer Implements IGroupLayer.GetAssociatedStructureLayer
        Return Me.Geometry.PumpStations
    End Function

    Public Function GetWidth(fid As Integer) As Single Implements IGroupLayer.GetWidth
        Return Me.FeatureTable.GetSingle(fid, Cols.Width, Single.NaN)
    End Function

    Public Sub SetWidth(fid As Integer, width As Single) Implements IGroupLayer.SetWidth
        Me.FeatureRow(fid).Item(Cols.Width) = width
    End Sub

    Public Function AddNewGroup(parentStructureIndex As Integer, Optional groupName As String = "") As Integer Implements IGroupLayer.AddNewGroup
        ' The shared extension does the work of creating and linking the group.
        Return IGroupLayerExtensions.AddNewGroup(Me, parentStructureIndex, groupName)
    End Function

    Public Sub SetAssociatedStructure(fid As Integer, parentStructureIndex As Integer) Implements IGroupLayer.SetAssociatedStructure
        SetActualStructureIndex(fid, parentStructureIndex)
    End Sub

    Public Sub UpdateAssociations(fromStructureFID As Integer, toStructureFID As Integer) Implements IGroupLayer.UpdateAssociations
        ' -1 marks a group with no station, so there is nothing to re-point.
        If fromStructureFID = -1 Then Return
        For fid = 0 To Me.FeatureCount - 1
            ' Every group that referred to the old station fid is moved to the new one.
            If Me.TryGetStructureIndex(fid) = fromStructureFID Then SetActualStructureIndex(fid, toStructureFID)
        Next
    End Sub

    Private Sub SetActualStructureIndex(fid As Integer, idx As Integer) Implements IGroupLayer.SetActualStructureIndex
        Me.FeatureRow(fid).Item(Cols.StructureIndex) = idx
    End Sub
End Class
