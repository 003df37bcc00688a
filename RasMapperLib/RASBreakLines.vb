' Holds a layer of breakline polylines for a RASGeometry, storing for each line a name, a hidden
' default-name flag and the near/far cell spacing and near-repeat attributes. Loading reads one
' HDF group in one of two layouts, chosen by whether an Attributes dataset exists. Saving always
' writes the newer layout, or deletes the group when the layer is empty. Added, reshaped and
' deleted features are reported to the geometry's 2D flow area as changed mesh inputs, and each
' added line first gets its default setup.
Imports System.ComponentModel
Imports Geospatial.Core
Imports Geospatial.IO
Imports H5Assist.VB

Public Class RASBreakLines
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer, IEnforceBreaklineLayer

    ''' <summary>
    ''' Root HDF path; every read and write in this class builds its dataset paths from it.
    ''' </summary>
    Private _HDFGroupName As String = "Geometry/2D Flow Area Break Lines"
    Public ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return _HDFGroupName
        End Get
    End Property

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

    Private _SimpleFeatureTypeName As String = "Breakline"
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
            Return "Breaklines"
        End Get
    End Property

    Private _NearSpacingColumnName As String = "Near Spacing"
    Public ReadOnly Property NearSpacingColumnName As String Implements IEnforceBreaklineLayer.NearSpacingColumnName
        Get
            Return _NearSpacingColumnName
        End Get
    End Property

    ''' <summary>
    ''' The disk name differs from the column name ("Cell Spacing Near" vs "Near Spacing"), so
    ''' callers must use the matching property for the table or the file.
    ''' </summary>
    Private _NearSpacingDiskName As String = "Cell Spacing Near"
    Public ReadOnly Property NearSpacingDiskName As String Implements IEnforceBreaklineLayer.NearSpacingDiskName
        Get
            Return _NearSpacingDiskName
        End Get
    End Property

    Private _FarSpacingColumnName As String = "Far Spacing"
    Public ReadOnly Property FarSpacingColumnName As String Implements IEnforceBreaklineLayer.FarSpacingColumnName
        Get
            Return _FarSpacingColumnName
        End Get
    End Property

    Private _FarSpacingDiskName As String = "Cell Spacing Far"
    Public ReadOnly Property FarSpacingDiskName As String Implements IEnforceBreaklineLayer.FarSpacingDiskName
        Get
            Return _FarSpacingDiskName
        End Get
    End Property

    Private _NearRepeatsColumnName As String = "Near Repeats"
    Public ReadOnly Property NearRepeatsColumnName As String Implements IEnforceBreaklineLayer.NearRepeatsColumnName
        Get
            Return _NearRepeatsColumnName
        End Get
    End Property

    ''' <summary>
    ''' Unlike the spacing pair, the column and disk names are identical here.
    ''' </summary>
    Private _NearRepeatsDiskName As String = "Near Repeats"
    Public ReadOnly Property NearRepeatsDiskName As String Implements IEnforceBreaklineLayer.NearRepeatsDiskName
        Get
            Return _NearRepeatsDiskName
        End Get
    End Property

    Private _FeaturesRequireUniqueNames As Boolean = True
    Public Overrides Property FeaturesRequireUniqueNames As Boolean
        Get
            Return _FeaturesRequireUniqueNames
        End Get
        Set(value As Boolean)
            _FeaturesRequireUniqueNames = value
        End Set
    End Property

    ''' <summary>
    ''' Reads geometry.SourceFilename at once, so geometry must not be Nothing.
    ''' </summary>
    Public Sub New(geometry As RASGeometry)
        MyBase.New("Breaklines", geometry.SourceFilename, True, True)
        Me._Geometry = geometry
    End Sub

    ''' <summary>
    ''' The table is copied, so later edits do not touch the caller's table. _Geometry stays
    ''' Nothing, so the Geometry?. calls in OnFeatureChanged do nothing for a layer built this way.
    ''' </summary>
    Public Sub New(overrideDT As DataTable)
        MyBase.New("Breaklines")
        OverrideFeatureTable(overrideDT.Copy)
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        ' Base columns are added first; the Name column, hidden flag and breakline columns follow
        ' them.
        MyBase.LoadDefaultAttributeColumns()
        Dim cg As New DataColumnGroup("Node Information", True)
        AddManagedAttributeColumn("Name", "Name", GetType(String), cg, DataColumnViewState.FreeRange, False)
        AddAttributeColumn(sIsDefaultName, GetType(Boolean), Nothing, DataColumnViewState.Invisible)
        EnforceBreaklineLayerExtensions.InitializeBreaklineColumns(Me)
    End Sub

    Protected Sub HDFLoadFeatureTable(hr As H5Assist.VB.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        ' If the group is absent, nothing is read and the table keeps its current rows.
        If hr.ExistsAsGroup(HDFGroupName) = True Then
            Dim attrName As String = HDFGroupName & "/Attributes"
            ' The Attributes dataset marks the newer layout: singular "Polyline" geometry plus
            ' managed columns.
            If hr.ExistsAsDataset(attrName) Then
                HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroupName & "/Polyline", True, False)
                ReadManagedColumns(hr, attrName)
            Else
                HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroupName & "/Polylines", True, False)
                ' Older layout: plural "Polylines", with names and spacing in separate datasets.
                HDFLoadFeatureTable_503(hr)
            End If
        End If
    End Sub
    Private Sub HDFLoadFeatureTable_503(hr As H5Assist.VB.H5Reader)
        HDF5Storage.ReadStringColumn(Me, hr, HDFGroupName & "/Names", "Name", Nothing)
        ' Columns of "Cell Spacing" fill "Near Spacing" and "Far Spacing" in that order.
        HDF5Storage.ReadColumns(Me, hr, HDFGroupName & "/Cell Spacing", {"Near Spacing", "Far Spacing"})
    End Sub

    Protected Sub HDFSaveFeatureTable(hw As H5Assist.VB.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' Deleting the group on an empty layer keeps stale breaklines from being reloaded later.
        If Me.FeatureCount = 0 Then
            hw.Delete(HDFGroupName)
        Else
            hw.CreateGroup(HDFGroupName)
            HDF5Storage.WritePolylineFeatures(Me, hw, $"{HDFGroupName}/Polyline")
            WriteManagedColumns(hw, $"{HDFGroupName}/Attributes")
        End If
    End Sub

    Public Overrides Function Clone() As Object
        ' The clone starts from a copy of the table and has no geometry, so its edits notify no
        ' flow area.
        Dim clonedLayer As New RASBreakLines(FeatureTable)
        For i As Integer = 0 To FeatureCount() - 1
            Dim f = Feature(i)
            If TypeOf f Is IEditableFeature Then
                ' Only editable features are replaced, with the result of their Save; others keep
                ' whatever the copied table supplies.
                clonedLayer.SetFeature(i, CType(f, IEditableFeature)?.Save)
            End If
        Next
        Return clonedLayer
    End Function

    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        ' Added lines are set up before the flow area is notified, so the notice sees the final
        ' name and settings.
        If args.ChangeType = FeatureChangedType.FeatureAdded Then
            For Each blIdx In args.FeatureIndicesChanged
                SetupNewBreakline(blIdx)
                Geometry?.D2FlowArea.NotifyMeshInputsChanged(GetPolyline(blIdx))
            Next
        ElseIf args.ChangeType = FeatureChangedType.FeatureGeometryChanged Then
            For Each blIdx In args.FeatureIndicesChanged
                Geometry?.D2FlowArea.NotifyMeshInputsChanged(GetPolyline(blIdx))
            Next
        ElseIf args.ChangeType = FeatureChangedType.FeatureDeleted Then
            ' Deleted features are given as objects because their indices no longer exist; TryCast
            ' passes Nothing for anything that is not a Polyline.
            For Each feat In args.FeaturesDeleted
                Geometry?.D2FlowArea.NotifyMeshInputsChanged(TryCast(feat, Polyline))
            Next
        End If
    End Sub

    ''' <summary>
    ''' A new line gets a unique name that is marked as a default, and one-cell protection is turned
    ''' on.
    ''' </summary>
    Private Sub SetupNewBreakline(blIdx As Integer)
        SetUniqueFeatureName(blIdx)
        SetIsDefaultName(blIdx, True)
        EnforceBreaklineLayerExtensions.SetEnforceOneCellProtectionRadius(Me, blIdx, True)
    End Sub

    ''' <summary>
    ''' An explicit rename clears the default-name flag, so the name is treated as chosen rather
    ''' than generated.
    ''' </summary>
    Public Overrides Sub SetFeatureName(fid As Integer, newName As String)
        FeatureRow(fid)("Name") = newName
        SetIsDefaultName(fid, False)
    End Sub

    ''' <summary>
    ''' Reads the hidden flag column set by SetupNewBreakline and SetFeatureName.
    ''' </summary>
    Function GetIsDefaultName(fid As Integer) As Boolean
        Return FeatureTable.GetBoolean(fid, sIsDefaultName)
    End Function
    Sub SetIsDefaultName(fid As Integer, value As Boolean)
        FeatureRow(fid)(sIsDefaultName) = value
    End Sub

End Class
