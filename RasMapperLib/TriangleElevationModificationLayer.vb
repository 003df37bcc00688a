' Holds triangle features that each change terrain elevations inside their triangle, with a value
' and a modification type stored per feature. The layer applies these changes to raster cell
' values and to profiles. Features live in the parent's source file under /Modifications/ followed
' by the layer name, and the layer can be renamed or removed only while editing. ObstructRaster
' and ObstructProfiles walk features in ID order, so where triangles overlap, a later feature sees
' values already changed by earlier ones. Features whose value is NaN are skipped, and the
' replacement rule for each type comes from ElevationModificationGroup.
Imports Geospatial.IO.Points
Imports Geospatial.VectorFeatures
Imports Utility.Extensions
Public Class TriangleElevationModificationLayer
    Inherits TriangleFeatureLayer
    Implements IElevationModificationLayer

    Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean = False
    Public Overrides ReadOnly Property CanMoveWithinLevel As Boolean = False
    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            If Not Me.IsEditing Then
                Return False
            End If
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property CanRemove As Boolean
        Get
            If Me.IsEditing Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property UsesParentSourceFilename As Boolean = True
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True
    Public Overrides ReadOnly Property HDFGroup As String
        Get
            ' Computed from LayerName on each read, so a layer named "Levee" maps to
            ' "/Modifications/Levee", and the path follows any rename.
            Return "/Modifications/" & LayerName
        End Get
    End Property

    Public Sub New(lyrName As String)
        MyBase.New(lyrName)
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ' Prepares the serializer before the enum-typed Elevation Type column is added.
        ElevationModificationGroup.InitializeElevationModTypeSerializer()
        Me.AddManagedAttributeColumn("Name", "Name", GetType(String))
        Me.AddManagedAttributeColumn("Elevation Value", "Elevation Value", GetType(Single))
        Me.AddManagedAttributeColumn("Elevation Type", "Elevation Type", GetType(ElevationModificationType), Nothing, DataColumnViewState.GrayedOut)
    End Sub

    Protected Overrides Function GetAssociatedTerrainLayer() As TerrainLayer
        ' Walks up the tree ancestors and returns the first TerrainLayer; reaching the root with
        ' none found falls back to the base lookup.
        Dim parent As TreeNode = Me
        Do While parent IsNot Nothing
            parent = parent.Parent
            If TypeOf parent Is TerrainLayer Then
                Return DirectCast(parent, TerrainLayer)
            End If
        Loop
        Return MyBase.GetAssociatedTerrainLayer
    End Function


    Public Sub ObstructRaster(raster As RasterM, values() As Single) Implements IElevationModificationLayer.ObstructRaster
        If Me.FeatureCount = 0 Then Return
        For fID As Integer = 0 To Me.FeatureCount - 1
            Dim tri As Triangle = Me.Triangle(fID)
            Dim modValue As Single = Me.GetElevationModificationValue(fID)
            If Single.IsNaN(modValue) Then Continue For
            Dim modType As ElevationModificationType = Me.GetElevationModificationType(fID)
            Dim triExtent As Extent = tri.ModificationBoundingBox.GetExtent
            ' A cheap bounding-box test comes first. A cell then changes only if its center lies
            ' inside the triangle, so a partly covered cell whose center is outside keeps its
            ' value.
            If raster.Overlaps(triExtent) Then
                Dim rowColRng As RowColRangeM = raster.RowColRange(triExtent, True)
                For r As Integer = rowColRng.MinRow To rowColRng.MaxRow
                    For c As Integer = rowColRng.MinCol To rowColRng.MaxCol
                        If tri.Contains(raster.CellCenter(r, c)) Then
                            Dim cellIndex As Integer = raster.CellIndex(r, c)
                            ' values is indexed by raster.CellIndex, so the array must hold one
                            ' entry per cell of this raster.
                            values(cellIndex) = ElevationModificationGroup.GetReplacementValue(values(cellIndex), modType, modValue)
                        End If
                    Next
                Next
            End If
        Next
    End Sub

    Public Sub ObstructProfiles(polylines As IList(Of Polyline), profiles As IList(Of Profile)) Implements IElevationModificationLayer.ObstructProfiles
        If Me.FeatureCount = 0 Then Return
        ' Tracks which profiles have been sorted, so each is sorted at most once and only if some
        ' triangle reaches it.
        Dim isSorted As New BitArray(profiles.Count)
        For fID As Integer = 0 To Me.FeatureCount - 1
            Dim tri As Triangle = Me.Triangle(fID)

            If Not RasMapperLib.Triangle.IsValid(tri) Then Continue For

            Dim modType As ElevationModificationType = Me.GetElevationModificationType(fID)
            Dim modValue As Single = Me.GetElevationModificationValue(fID)
            If Single.IsNaN(modValue) Then Continue For


            Dim triExtent As Extent = tri.ModificationBoundingBox.GetExtent
            For lineIndex As Integer = 0 To polylines.Count - 1
                Dim pline As Polyline = polylines(lineIndex)
                If triExtent.Overlaps(pline) Then
                    Dim prof As Profile = profiles(lineIndex)
                    Dim totalLen As Single = CSng(pline.Length)
                    If Not isSorted(lineIndex) Then
                        prof.SortByStation()
                        isSorted(lineIndex) = True
                    End If

                    ' A line wholly inside the triangle is replaced over its full length, from
                    ' station 0 to totalLen. Otherwise only the station ranges returned by
                    ' GetContainedSubsegments are replaced, one range at a time.
                    If tri.Contains(pline) Then
                        ElevationModificationGroup.ReplaceProfileSubsection(prof, totalLen, 0, totalLen, modType, modValue)
                        profiles(lineIndex) = prof
                    Else
                        Dim rngs As List(Of Tuple(Of Double, Double)) = tri.GetContainedSubsegments(pline)
                        profiles(lineIndex) = prof
                        If Not rngs.IsNullOrEmpty Then
                            For Each rng As Tuple(Of Double, Double) In rngs
                                ElevationModificationGroup.ReplaceProfileSubsection(prof, totalLen, CSng(rng.Item1), CSng(rng.Item2), modType, modValue)
                                profiles(lineIndex) = prof
                            Next
                        End If
                    End If
                End If
            Next

        Next
    End Sub

    Public Sub ObstructPoints(points As IPoints, valuesPerPoint() As Single, pointSpIdx As SpatialIndex(Of Integer)) Implements IElevationModificationLayer.ObstructPoints
        If Me.FeatureCount = 0 Then Return
    End Sub

    Public Function GetElevationModificationValue(fid As Integer) As Single
        ' A missing value reads as NaN, which makes the Obstruct methods ignore the feature.
        Return Me.FeatureTable.GetSingle(fid, "Elevation Value", Single.NaN)
    End Function

    Public Sub SetElevationModificationValue(fid As Integer, value As Single)
        Me.FeatureRow(fid).Item("Elevation Value") = value
    End Sub

    Public Function GetElevationModificationType(fid As Integer) As ElevationModificationType
        ' A null or DBNull type defaults to SetValue; any stored value is converted through
        ' Integer to the enum.
        Dim val = Me.FeatureRow(fid).Item("Elevation Type")
        If val Is Nothing OrElse IsDBNull(val) Then Return ElevationModificationType.SetValue
        Return CType(CInt(val), ElevationModificationType)
    End Function

    Public Sub SetElevationModificationType(fid As Integer, modType As ElevationModificationType)
        Me.FeatureRow(fid).Item("Elevation Type") = modType
    End Sub

End Class
