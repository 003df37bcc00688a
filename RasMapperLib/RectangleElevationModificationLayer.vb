' Applies rectangular elevation modifications to terrain rasters and cross-section profiles, where
' each rectangle is a feature with a value and a modification type. Each feature row carries an
' Elevation Value and an Elevation Type. The value reads as NaN when unset, and the obstruct
' methods then skip that feature; an empty type reads as SetValue. ObstructRaster rewrites covered
' cell values in place and ObstructProfiles rewrites covered profile stations, both through the
' replacement rules in ElevationModificationGroup. Features are applied in feature-index order, so
' where rectangles overlap, later features act on values that earlier ones already changed.
Imports H5Assist
Imports RasMapperLib.Mapping
Imports Utility.Extensions

Public Class RectangleElevationModificationLayer
    Inherits RectangleFeatureLayer
    Implements IElevationModificationLayer

    Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean = False
    Public Overrides ReadOnly Property CanMoveWithinLevel As Boolean = False
    ''' <summary>
    ''' Renaming is allowed only while the layer is in edit mode, and CanRemove below follows the
    ''' same rule.
    ''' </summary>
    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            Return If(Not IsEditing, False, True)
        End Get
    End Property
    Public Overrides ReadOnly Property CanRemove As Boolean
        Get
            Return If(IsEditing, True, False)
        End Get
    End Property

    Public Overrides ReadOnly Property UsesParentSourceFilename As Boolean = True
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True

    ''' <summary>
    ''' The group path is built from LayerName, so renaming the layer changes where its data is
    ''' addressed; e.g. a layer named "Levee" maps to /Modifications/Levee.
    ''' </summary>
    Public Overrides ReadOnly Property HDFGroup As String
        Get
            Return $"/Modifications/{LayerName}"
        End Get
    End Property

    Public Sub New(lyrName As String)
        MyBase.New(lyrName)
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ' The serializer setup runs before the Elevation Type column, whose type is that enum, is
        ' registered.
        ElevationModificationGroup.InitializeElevationModTypeSerializer()
        AddManagedAttributeColumn("Name", "Name", GetType(String))
        AddManagedAttributeColumn("Elevation Value", "Elevation Value", GetType(Single))
        AddManagedAttributeColumn("Elevation Type", "Elevation Type", GetType(ElevationModificationType), Nothing, DataColumnViewState.GrayedOut, False)
    End Sub

    ''' <summary>
    ''' Walks up the tree from this layer and returns the nearest ancestor that is a TerrainLayer.
    ''' Once the root's Nothing parent is reached the loop ends, and the base lookup is used
    ''' instead.
    ''' </summary>
    Protected Overrides Function GetAssociatedTerrainLayer() As TerrainLayer
        Dim current As TreeNode = Me
        Do While current IsNot Nothing
            current = current.Parent
            If TypeOf current Is TerrainLayer Then
                Return DirectCast(current, TerrainLayer)
            End If
        Loop
        Return MyBase.GetAssociatedTerrainLayer
    End Function

#Region " IElevationModificationLayer "
    Public Sub ObstructRaster(raster As RasterM, values() As Single) Implements IElevationModificationLayer.ObstructRaster
        Dim cnt = FeatureCount()
        If cnt = 0 Then Return
        For fid = 0 To cnt - 1
            Dim irectangle = Me.Rectangle(fid)
            ' GetElevationModificationValue yields NaN for an empty cell, so features without a
            ' value are skipped by the next check.
            Dim mod_val = CSng(GetElevationModificationValue(fid))

            If Single.IsNaN(mod_val) Then Continue For
            Dim mod_type = GetElevationModificationType(fid)

            ' The bounding box extent only narrows the row and column range cheaply; the per-cell
            ' Contains test below decides which cells are actually changed.
            Dim rectangle_ext = irectangle.ModificationBoundingBox.GetExtent
            If Not raster.Overlaps(rectangle_ext) Then Continue For
            Dim rrColRange = raster.RowColRange(rectangle_ext, True)
            For row = rrColRange.MinRow To rrColRange.MaxRow
                For col = rrColRange.MinCol To rrColRange.MaxCol
                    If Not irectangle.Contains(raster.CellCenter(row, col)) Then Continue For
                    Dim cellIndex = raster.CellIndex(row, col)
                    ' The cell is modified in place, so a later overlapping feature receives this
                    ' already replaced value as its input.
                    values(cellIndex) = ElevationModificationGroup.GetReplacementValue(values(cellIndex), mod_type, mod_val)
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Expects polylines and profiles to be parallel lists, with profile i lying along polyline i.
    ''' Profiles are modified in place, and stations are measured from the polyline start.
    ''' </summary>
    Public Sub ObstructProfiles(polylines As IList(Of Polyline), profiles As IList(Of Profile)) Implements IElevationModificationLayer.ObstructProfiles
        Dim cnt = FeatureCount()
        If cnt = 0 Then Return
        ' One bit per profile records whether it has been sorted yet, so each touched profile is
        ' sorted by station once, before its first replacement, and untouched profiles are never
        ' sorted.
        Dim updated_profile_bits = New BitArray(profiles.Count)
        For fid = 0 To cnt - 1
            Dim rectangleBBox = Me.Rectangle(fid)
            If Not RectangleFeature.IsValid(rectangleBBox) Then Continue For
            Dim mod_type = GetElevationModificationType(fid)
            Dim mod_val = GetElevationModificationValue(fid)
            If Single.IsNaN(mod_val) Then Continue For

            Dim outline_ext = rectangleBBox.ModificationBoundingBox.GetExtent
            For i = 0 To polylines.Count - 1
                Dim line = polylines(i)
                If outline_ext.Overlaps(line) Then
                    Dim profile = profiles(i)
                    Dim pline_len = CSng(line.Length)
                    If updated_profile_bits(i) = False Then
                        profile.SortByStation()
                        updated_profile_bits(i) = True
                    End If
                    ' A polyline fully inside the rectangle is replaced over its whole length;
                    ' e.g. a 120-unit line gets ReplaceProfileSubsection(profile, 120, 0, 120,
                    ' ...).
                    If rectangleBBox.Contains(line) Then
                        ElevationModificationGroup.ReplaceProfileSubsection(profile, pline_len, 0, pline_len, mod_type, mod_val)
                        profiles(i) = profile
                    Else
                        ' Otherwise only the pieces of the line inside the rectangle are replaced,
                        ' each given as start and end distances along the line; with no pieces
                        ' there is nothing to change.
                        Dim containedSubsegments = rectangleBBox.GetContainedSubsegments(line)
                        If containedSubsegments.IsNullOrEmpty Then Continue For
                        For Each subsegment In containedSubsegments
                            ElevationModificationGroup.ReplaceProfileSubsection(profile, pline_len, CSng(subsegment.Item1), CSng(subsegment.Item2), mod_type, mod_val)
                            profiles(i) = profile
                        Next
                    End If
                End If
            Next
        Next
    End Sub

    Public Sub ObstructPoints(points As IPoints, valuesPerPoint() As Single, pointSpIdx As SpatialIndex(Of Integer)) Implements IElevationModificationLayer.ObstructPoints
        Dim cnt As Integer = Me.FeatureCount
        If cnt = 0 Then Return
    End Sub

    Public Function GetElevationModificationValue(fid As Integer) As Single
        Return FeatureTable.GetSingle(fid, "Elevation Value", Single.NaN)
    End Function

    Public Sub SetElevationModificationValue(fid As Integer, value As Single)
        FeatureRow(fid)("Elevation Value") = value
    End Sub

    ''' <summary>
    ''' An empty or DBNull type cell is read as SetValue, so features created without a type are
    ''' treated as SetValue.
    ''' </summary>
    Public Function GetElevationModificationType(fid As Integer) As ElevationModificationType
        Dim val = FeatureRow(fid)("Elevation Type")
        If val Is Nothing OrElse IsDBNull(val) Then
            Return ElevationModificationType.SetValue
        Else
            Return CType(val, ElevationModificationType)
        End If
    End Function

    Public Sub SetElevationModificationType(fid As Integer, modType As ElevationModificationType)
        FeatureRow(fid)("Elevation Type") = modType
    End Sub
#End Region
End Class
