''' <summary>
''' Lines that raise or set the terrain along them (levees, ground lines). The elevation along a line
''' comes from its control points, projected onto it and interpolated by station, or, without such
''' points, from its Elevation Value; it is applied over the line's Top Width. Stored in the terrain
''' file under "/Modifications/&lt;name&gt;", with its control points under "Control Points".
''' </summary>
Public Class GroundLineModificationLayer
    Inherits PolylineFeatureLayer
    Implements IElevationModificationLayer, IContainsControlPointsLayer

    Public Const ModificationType As String = "Levee"
    Public Const sTopWidth As String = "Top Width"

    ''' <summary>
    ''' The terrain is used only by GetLayerValueAtPoint to sample ground under a control point;
    ''' when it is Nothing, that sampling yields NaN.
    ''' </summary>
    Private ReadOnly _terrainLayer As TerrainLayer
    ''' <summary>
    ''' GetElevationModificationType returns this when a row's Elevation Type cell is Nothing or
    ''' DBNull, so lines added without a type still get a replacement rule.
    ''' </summary>
    Private ReadOnly _defaultModType As ElevationModificationType

    ''' <summary>
    ''' One control-point layer serves every line in this layer; GetControlProfile assigns points to
    ''' lines by distance, so a single point can shape several lines that pass near it.
    ''' </summary>
    Public ReadOnly Property ControlPoints As ElevationControlPointLayer

    ''' <summary>
    ''' Both moves are refused because the control-point path below is built from this layer's HDF
    ''' group.
    ''' </summary>
    Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean = False
    Public Overrides ReadOnly Property CanMoveWithinLevel As Boolean = False
    Public Overrides ReadOnly Property UsesParentSourceFilename As Boolean = True
    ''' <summary>
    ''' The edit request goes to the parent layer, where the terrain modifications are held, and not
    ''' to this layer.
    ''' </summary>
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True

    Public ReadOnly Property HDFGroup As String
        Get
            ' The path depends on LayerName, so a rename changes where load and save go. The
            ' control-point path is computed from it once, in the constructor, and does not follow
            ' a later rename.
            Return ElevationModificationGroup.HDFModificationGroup & "/" & ElevationModificationGroup.SanitizeHDFDatasetName(LayerName)
        End Get
    End Property

    ''' <param name="defaultModType">How a line without an Elevation Type meets the terrain.</param>
    Public Sub New(lyrName As String, terrainLayer As TerrainLayer, defaultModType As ElevationModificationType)
        ' The base constructor must run first so LayerName is set before HDFGroup is read for the
        ' control-point path.
        MyBase.New(lyrName)
        _terrainLayer = terrainLayer
        _defaultModType = defaultModType
        ' The two delegates let the control-point layer sample terrain at a point and find where
        ' the point sits on each line.
        ControlPoints = New ElevationControlPointLayer("Control Points", HDFGroup & "/Control Points", True,
                                                       AddressOf GetLayerValueAtPoint, AddressOf GetElevationChangingPointOnAllPerimeters)
        Nodes.Add(ControlPoints)
        ' Any control-point edit can change the profile of any line, so ControlPointsChanged
        ' reports all lines as modified.
        AddHandler ControlPoints.FeatureChanged, AddressOf ControlPointsChanged
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ElevationModificationGroup.InitializeElevationModTypeSerializer()
        AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sTopWidth, sTopWidth, GetType(Single), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(ElevationModificationGroup.sElevation, ElevationModificationGroup.sElevation, GetType(Single), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(ElevationModificationGroup.sElevationType, ElevationModificationGroup.sElevationType, GetType(ElevationModificationType), Nothing, DataColumnViewState.FreeRange, False)
    End Sub

    Protected Overrides Sub LoadFeatureTable()
        ' Without a file the table is left empty; this is not treated as an error.
        If String.IsNullOrEmpty(SourceFilename) OrElse Not SourceFileExists Then Return
        Try
            Using hr As New H5Assist.VB.H5Reader(SourceFilename)
                ' A missing group means this layer was never saved to the file, so nothing is
                ' read.
                If Not hr.ExistsAsGroup(HDFGroup) Then Return
                HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroup & "/Polyline", False, False)
                ' Attributes are optional. Without that dataset the managed columns keep their
                ' defaults for the loaded polylines.
                If hr.ExistsAsDataset(HDFGroup & "/Attributes") Then ReadManagedColumns(hr, HDFGroup & "/Attributes")
            End Using
        Catch ex As Exception
            ' Failures are kept in ErrorMessage and not rethrown, so callers may get an empty or
            ' partly read table.
            ErrorMessage = "Could not load layer: " & ex.Message
        End Try
    End Sub

    Protected Overrides Function SaveFeatureTableInternal() As Boolean
        ' An unloaded table is not written, so a save cannot replace stored features with an empty
        ' in-memory layer.
        If Not IsFeatureTableLoaded() OrElse String.IsNullOrEmpty(SourceFilename) Then Return False
        ' An empty layer with no file counts as saved, and no file is created for it.
        If FeatureCount() = 0 AndAlso Not SourceFileExists Then Return True
        Try
            Using hw As New H5Assist.VB.H5Writer(SourceFilename)
                HDF5Storage.WritePolylineFeatures(Me, hw, HDFGroup & "/Polyline")
                WriteManagedColumns(hw, HDFGroup & "/Attributes")
                hw.WriteAttribute(HDFGroup, ElevationModificationGroup.HDFTypeAttribute, ModificationType)
            End Using
        Catch ex As Exception
            ErrorMessage = "Could not save layer: " & ex.Message
            Return False
        End Try
        Return True
    End Function

    Public Function GetTopWidth(fid As Integer) As Single
        ' NaN means no width was set; HalfWidth turns NaN or any width of zero or less into a
        ' half-width of 0.
        Return FeatureTable.GetSingle(fid, sTopWidth, Single.NaN)
    End Function

    Public Sub SetTopWidth(fid As Integer, value As Single)
        FeatureRow(fid)(sTopWidth) = value
    End Sub

    Public Function GetElevationModificationValue(fid As Integer) As Single
        ' NaN when unset. GetElevationAtStation returns this for a line without control points, so
        ' such a line yields NaN and is skipped by all three Obstruct methods.
        Return FeatureTable.GetSingle(fid, ElevationModificationGroup.sElevation, Single.NaN)
    End Function

    Public Sub SetElevationModificationValue(fid As Integer, value As Single)
        FeatureRow(fid)(ElevationModificationGroup.sElevation) = value
    End Sub

    Public Function GetElevationModificationType(fid As Integer) As ElevationModificationType
        Dim v = FeatureRow(fid).Item(ElevationModificationGroup.sElevationType)
        If v Is Nothing OrElse IsDBNull(v) Then Return _defaultModType
        Return CType(v, ElevationModificationType)
    End Function

    Public Sub SetElevationModificationType(fid As Integer, modType As ElevationModificationType)
        FeatureRow(fid)(ElevationModificationGroup.sElevationType) = modType
    End Sub

    ''' <summary>
    ''' The line's elevation profile: (station, elevation) of its control points within tolerance of
    ''' the line, sorted by station. Empty when none lie on it.
    ''' </summary>
    Public Function GetControlProfile(fid As Integer) As List(Of Tuple(Of Double, Single))
        Dim line = Me.Polyline(fid)
        Dim tol = GetElevPtTolerance(fid)
        Dim result As New List(Of Tuple(Of Double, Single))
        For i = 0 To ControlPoints.FeatureCount - 1
            Dim cp = ControlPoints.Point(i)
            Dim z = ControlPoints.GetElevation(i)
            ' Points with no elevation are left out and cannot pull the profile toward NaN.
            If Single.IsNaN(z) Then Continue For
            Dim dist As Double
            Dim pop = line.NearestPointOnPolyline(New PointM(cp.X, cp.Y), dist)
            If pop Is Nothing OrElse Not pop.IsValid() OrElse dist > tol Then Continue For
            result.Add(Tuple.Create(line.DistanceAlong(pop), z))
        Next
        ' Sorting by station is what lets GetElevationAtStation scan the list in order for the
        ' first station at or beyond its target.
        result.Sort(Function(a, b) a.Item1.CompareTo(b.Item1))
        Return result
    End Function

    ''' <summary>
    ''' Elevation at a station: linear between control points, held flat past the first and last;
    ''' the Elevation Value when the line has no control points.
    ''' </summary>
    Public Function GetElevationAtStation(fid As Integer, station As Double, Optional profile As List(Of Tuple(Of Double, Single)) = Nothing) As Single
        If profile Is Nothing Then profile = GetControlProfile(fid)
        If profile.Count = 0 Then Return GetElevationModificationValue(fid)
        ' Example: profile (0,10),(100,20). Station -5 gives 10, station 25 gives 10 + 10·25/100 =
        ' 12.5, and station 150 falls through to 20.
        If station <= profile(0).Item1 Then Return profile(0).Item2
        For i = 1 To profile.Count - 1
            If station <= profile(i).Item1 Then
                Dim a = profile(i - 1), b = profile(i)
                ' Two points at the same station would divide by zero, so the later one's
                ' elevation is returned.
                If b.Item1 = a.Item1 Then Return b.Item2
                Return CSng(a.Item2 + (b.Item2 - a.Item2) * (station - a.Item1) / (b.Item1 - a.Item1))
            End If
        Next
        Return profile(profile.Count - 1).Item2
    End Function

    ''' <summary>
    ''' The new elevation at pt for line fid, or NaN when pt lies outside half the top width.
    ''' </summary>
    Private Function ElevationNear(fid As Integer, line As Polyline, halfWidth As Double, pt As PointM, profile As List(Of Tuple(Of Double, Single))) As Single
        Dim dist As Double
        Dim pop = line.NearestPointOnPolyline(pt, dist)
        ' The caller chooses halfWidth. ObstructRaster widens it to at least half a cell; the
        ' other callers use the plain top-width half.
        If pop Is Nothing OrElse Not pop.IsValid() OrElse dist > halfWidth Then Return Single.NaN
        Return GetElevationAtStation(fid, line.DistanceAlong(pop), profile)
    End Function

    Private Function HalfWidth(fid As Integer) As Double
        Dim w = GetTopWidth(fid)
        ' Example: width 6 gives 3. A width of 0 gives 0, so outside the raster only points lying
        ' exactly on the line are changed.
        Return If(Single.IsNaN(w) OrElse w <= 0, 0, w / 2)
    End Function

    Public Sub ObstructRaster(raster As RasterM, values() As Single) Implements IElevationModificationLayer.ObstructRaster
        For fid = 0 To FeatureCount() - 1
            Dim line = Me.Polyline(fid)
            If Not RasMapperLib.Polyline.IsValidPolyline(line) Then Continue For
            ' A line without width still marks the cells it crosses.
            Dim hw = Math.Max(HalfWidth(fid), raster.CellSize / 2)
            ' The extent is grown by hw so cells beside the line and past its ends are visited;
            ' lines entirely off this raster are skipped.
            Dim ext = line.GetExtent().Extend(hw)
            If Not raster.Overlaps(ext) Then Continue For
            ' The profile is built once per line and passed down, so ElevationNear does not
            ' rebuild it for every cell.
            Dim profile = GetControlProfile(fid)
            Dim mt = GetElevationModificationType(fid)
            Dim rr = raster.RowColRange(ext, True)
            For row = rr.MinRow To rr.MaxRow
                For col = rr.MinCol To rr.MaxCol
                    Dim z = ElevationNear(fid, line, hw, raster.CellCenter(row, col), profile)
                    If Single.IsNaN(z) Then Continue For
                    Dim idx = raster.CellIndex(row, col)
                    ' Lines are handled in feature order, so where lines overlap, a later line
                    ' works on values an earlier one has already changed.
                    values(idx) = ElevationModificationGroup.GetReplacementValue(values(idx), mt, z)
                Next
            Next
        Next
    End Sub

    Public Sub ObstructProfiles(polylines As IList(Of Polyline), profiles As IList(Of Profile)) Implements IElevationModificationLayer.ObstructProfiles
        For fid = 0 To FeatureCount() - 1
            Dim line = Me.Polyline(fid)
            If Not RasMapperLib.Polyline.IsValidPolyline(line) Then Continue For
            ' Unlike ObstructRaster, there is no cell-size minimum here, so a line with no width
            ' touches only points lying exactly on it.
            Dim hw = HalfWidth(fid)
            Dim ext = line.GetExtent().Extend(hw)
            Dim profile = GetControlProfile(fid)
            Dim mt = GetElevationModificationType(fid)
            For j = 0 To polylines.Count - 1
                Dim other = polylines(j)
                ' The extent test is a quick filter before every profile point of the other
                ' polyline is walked.
                If Not ext.Overlaps(other) Then Continue For
                Dim pf = profiles(j)
                For k = 0 To pf.Count - 1
                    Dim p2 = pf(k)
                    ' A profile's X is the distance along its own polyline; it is turned into a
                    ' map point so distance to this line can be measured.
                    Dim pop = other.PointAtDistance(p2.X)
                    If pop Is Nothing OrElse Not pop.IsValid() Then Continue For
                    Dim z = ElevationNear(fid, line, hw, pop.PointM, profile)
                    If Single.IsNaN(z) Then Continue For
                    p2.Y = ElevationModificationGroup.GetReplacementValue(p2.Y, mt, z)
                    pf(k) = p2
                Next
            Next
        Next
    End Sub

    Public Sub ObstructPoints(points As IPoints, valuesPerPoint() As Single, pointSpIdx As SpatialIndex(Of Integer)) Implements IElevationModificationLayer.ObstructPoints
        For fid = 0 To FeatureCount() - 1
            Dim line = Me.Polyline(fid)
            If Not RasMapperLib.Polyline.IsValidPolyline(line) Then Continue For
            Dim hw = HalfWidth(fid)
            Dim profile = GetControlProfile(fid)
            Dim mt = GetElevationModificationType(fid)
            ' Each point is tested against each valid line, so the cost grows with points times
            ' lines.
            For i = 0 To points.PointMCount - 1
                Dim z = ElevationNear(fid, line, hw, points.PointM(i), profile)
                If Not Single.IsNaN(z) Then valuesPerPoint(i) = ElevationModificationGroup.GetReplacementValue(valuesPerPoint(i), mt, z)
            Next
        Next
    End Sub

#Region "IContainsControlPointsLayer"
    Private Function IContainsControlPointsLayer_FeatureCount() As Integer Implements IContainsControlPointsLayer.FeatureCount
        Return FeatureCount()
    End Function

    Public Function NearestPointOnPolyline(idx As Integer, pt As PointM) As PointOnPolyline Implements IContainsControlPointsLayer.NearestPointOnPolyline
        Return Me.Polyline(idx).NearestPointOnPolyline(pt)
    End Function

    ''' <summary>
    ''' How near a control point must be to a line to belong to it: half its top width, and at least
    ''' a thousandth of the line's length.
    ''' </summary>
    Public Function GetElevPtTolerance(fid As Integer) As Single Implements IContainsControlPointsLayer.GetElevPtTolerance
        Return CSng(Math.Max(HalfWidth(fid), Me.Polyline(fid).Length / 1000))
    End Function

    Public Function GetLayerValueAtPoint(pt As PointM, useObstructions As Boolean) As Single Implements IContainsControlPointsLayer.GetLayerValueAtPoint
        If _terrainLayer Is Nothing Then Return Single.NaN
        ' The single point is passed as a one-element array, and the first result is returned.
        Return _terrainLayer.ComputePointElevations({pt}, useObstructions)(0)
    End Function

    ''' <summary>
    ''' For each line the control point belongs to, its place on the line.
    ''' </summary>
    Public Function GetElevationChangingPointOnAllPerimeters(crtlPtFID As Integer) As Dictionary(Of Integer, PointM) Implements IContainsControlPointsLayer.GetElevationChangingPointOnAllPerimeters
        Dim result As New Dictionary(Of Integer, PointM)
        Dim cp = ControlPoints.Point(crtlPtFID)
        Dim pt As New PointM(cp.X, cp.Y)
        For fid = 0 To FeatureCount() - 1
            Dim line = Me.Polyline(fid)
            If Not RasMapperLib.Polyline.IsValidPolyline(line) Then Continue For
            Dim dist As Double
            Dim pop = line.NearestPointOnPolyline(pt, dist)
            ' This is the same tolerance as in GetControlProfile, so every line listed here is one
            ' whose profile the control point shapes.
            If pop IsNot Nothing AndAlso pop.IsValid() AndAlso dist <= GetElevPtTolerance(fid) Then result(fid) = pop.PointM
        Next
        Return result
    End Function

    Public Sub ControlPointsChanged(sender As Object, args As FeatureChangedEventArgs) Implements IContainsControlPointsLayer.ControlPointsChanged
        ' An empty layer raises nothing; otherwise every line is reported as modified, whichever
        ' control point changed.
        If FeatureCount() > 0 Then OnFeatureChanged(New FeatureChangedEventArgs(Enumerable.Range(0, FeatureCount()), FeatureChangedType.FeatureModified))
    End Sub
#End Region
End Class
