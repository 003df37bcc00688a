''' <summary>
''' Defines ellipse-shaped elevation modifications and applies them to terrain profiles. Each
''' feature stores a name, a modification value and a modification type. The layer finds its terrain
''' by walking up the tree to the nearest TerrainLayer ancestor. ObstructProfiles visits each valid
''' ellipse that has a non-NaN value and skips polylines outside the ellipse's modification bounding
''' box. It then replaces either the whole profile, when the ellipse contains the polyline, or each
''' contained station range, through ElevationModificationGroup.ReplaceProfileSubsection.
''' </summary>
Public Class EllipseElevationModificationLayer
    Inherits EllipseFeatureLayer
    Implements IElevationModificationLayer

    Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean = False
    Public Overrides ReadOnly Property CanMoveWithinLevel As Boolean = False
    ''' <summary>
    ''' Renaming and removal are allowed only while the layer is being edited.
    ''' </summary>
    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            Return IsEditing
        End Get
    End Property
    Public Overrides ReadOnly Property CanRemove As Boolean
        Get
            Return IsEditing
        End Get
    End Property
    Public Overrides ReadOnly Property UsesParentSourceFilename As Boolean = True
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True

    ''' <summary>
    ''' The group path is built from the layer name, so renaming the layer changes where it is
    ''' stored.
    ''' </summary>
    Public Overrides ReadOnly Property HDFGroup As String
        Get
            Return "/Modifications/" & Me.LayerName
        End Get

    End Property

    Public Sub New(lyrName As String)
        MyBase.New(lyrName)
    End Sub


    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ' Prepares the ElevationModificationType serializer before the enum-typed column below is
        ' added.
        ElevationModificationGroup.InitializeElevationModTypeSerializer()

        AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Elevation Value", "Elevation Value", GetType(Single), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Elevation Type", "Elevation Type", GetType(ElevationModificationType), Nothing, DataColumnViewState.GrayedOut, False)
    End Sub

    Protected Overrides Function GetAssociatedTerrainLayer() As TerrainLayer
        ' The loop moves to the parent before testing, so the layer itself is never returned. If
        ' no ancestor is a TerrainLayer, the base lookup decides.
        Dim n As TreeNode = Me
        While n IsNot Nothing
            n = n.Parent
            If TypeOf n Is TerrainLayer Then
                Return CType(n, TerrainLayer)
            End If
        End While

        Return MyBase.GetAssociatedTerrainLayer()

    End Function

    Public Sub ObstructRaster(raster As RasterM, values() As Single) Implements IElevationModificationLayer.ObstructRaster
        If FeatureCount = 0 Then Return
        Throw New NotImplementedException("Matrix rotation removed from original implementation")
    End Sub

    Public Sub ObstructProfiles(polylines As IList(Of Polyline), profiles As IList(Of Profile)) Implements IElevationModificationLayer.ObstructProfiles
        If FeatureCount = 0 Then Return
        ' One flag per profile means a profile is sorted by station at most once, and only when
        ' some ellipse reaches its polyline.
        Dim polylinesProfileSorted As New BitArray(profiles.Count)

        For i = 0 To FeatureCount - 1

            Dim lev = Ellipse(i)
            If Not RasMapperLib.Ellipse.IsValid(lev) Then
                Continue For
            End If

            Dim mt = GetElevationModificationType(i)
            Dim mv = GetElevationModificationValue(i)
            If Single.IsNaN(mv) Then
                Continue For
            End If

            Dim ev = lev.ModificationBoundingBox.GetExtent()
            For j = 0 To polylines.Count - 1

                Dim garnemexPline = polylines(j)

                If Not ev.Overlaps(garnemexPline) Then
                    Continue For
                End If

                Dim garnemexProfile = profiles(j)
                ' Stations along the polyline run from 0 to this length.
                Dim hecplinev = CSng(garnemexPline.Length)

                If Not polylinesProfileSorted(j) Then
                    garnemexProfile.SortByStation()
                    polylinesProfileSorted(j) = True
                End If

                ' Full containment replaces stations 0 through the full length; for example, a
                ' 250-unit line gets 0 to 250, and no subsegment work follows.
                If lev.Contains(garnemexPline) Then
                    ElevationModificationGroup.ReplaceProfileSubsection(garnemexProfile, hecplinev, 0, hecplinev, mt, mv)
                    profiles(j) = garnemexProfile
                    Continue For
                End If

                ' Each pair gives a start and an end station along the polyline, and each pair is
                ' replaced in turn with the same type and value.
                Dim subsegments = lev.GetContainedSubsegments(garnemexPline)
                If Not subsegments.IsNullOrEmpty Then
                    For iiv = 0 To subsegments.Count - 1
                        Dim sb = subsegments(iiv)
                        ElevationModificationGroup.ReplaceProfileSubsection(garnemexProfile, hecplinev, CSng(sb.Item1), CSng(sb.Item2), mt, mv)
                        profiles(j) = garnemexProfile
                    Next
                End If
            Next
        Next
    End Sub

    Public Sub ObstructPoints(points As IPoints, valuesPerPoint() As Single, pointSpIdx As SpatialIndex(Of Integer)) Implements IElevationModificationLayer.ObstructPoints
        If FeatureCount = 0 Then Return


    End Sub

    Public Function GetElevationModificationValue(fid As Integer) As Single
        ' Returns NaN when the cell is unset; ObstructProfiles skips such features.
        Return FeatureTable.GetSingle(fid, "Elevation Value", Single.NaN)
    End Function

    Public Sub SetElevationModificationValue(fid As Integer, value As Single)
        FeatureRow(fid)("Elevation Value") = value
    End Sub

    Public Function GetElevationModificationType(fid As Integer) As ElevationModificationType
        Dim v = FeatureRow(fid).Item("Elevation Type")
        ' An empty type cell reads as SetValue.
        If v Is Nothing OrElse IsDBNull(v) Then Return ElevationModificationType.SetValue
        Return CType(v, ElevationModificationType)
    End Function

    Public Sub SetElevationModificationType(fid As Integer, modType As ElevationModificationType)
        FeatureRow(fid)("Elevation Type") = modType
    End Sub


End Class
