''' <summary>
''' Polygons that change terrain values. Inside a polygon the new elevation comes from the control
''' points that lie in it (weighted by inverse squared distance), or, without such points, from the
''' polygon's Elevation Value; the Elevation Type says how it meets the terrain. Stored in the terrain
''' file under "/Modifications/&lt;name&gt;", with its control points under "Control Points".
''' </summary>
Public Class PolygonElevationModificationLayer
    Inherits PolygonFeatureLayer
    Implements IElevationModificationLayer, IContainsControlPointsLayer

    ''' <summary>
    ''' Written as the group's type attribute on save, so a reader of the terrain file can tell this
    ''' modification is polygon-based.
    ''' </summary>
    Public Const ModificationType As String = "Polygon"

    Private ReadOnly _terrainLayer As TerrainLayer

    Public ReadOnly Property ControlPoints As ElevationControlPointLayer

    Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean = False
    Public Overrides ReadOnly Property CanMoveWithinLevel As Boolean = False
    Public Overrides ReadOnly Property UsesParentSourceFilename As Boolean = True
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True

    Public ReadOnly Property HDFGroup As String
        Get
            ' The group path is built from the sanitized layer name. The control point path on the
            ' next lines is computed once, from the name the layer has at construction.
            Return ElevationModificationGroup.HDFModificationGroup & "/" & ElevationModificationGroup.SanitizeHDFDatasetName(LayerName)
        End Get
    End Property

    Public Sub New(lyrName As String, terrainLayer As TerrainLayer)
        MyBase.New(lyrName)
        _terrainLayer = terrainLayer
        ' The control point layer gets two callbacks into this layer: one to sample the terrain
        ' under a point, and one to find the perimeter points of the polygons that contain a
        ' control point.
        ControlPoints = New ElevationControlPointLayer("Control Points", HDFGroup & "/Control Points", True,
                                                       AddressOf GetLayerValueAtPoint, AddressOf GetElevationChangingPointOnAllPerimeters)
        ' Adding the layer to Nodes makes the control points a child of this layer.
        Nodes.Add(ControlPoints)
        ' Any edit to a control point is turned into a change of every polygon; see
        ' ControlPointsChanged.
        AddHandler ControlPoints.FeatureChanged, AddressOf ControlPointsChanged
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ElevationModificationGroup.InitializeElevationModTypeSerializer()
        AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(ElevationModificationGroup.sElevation, ElevationModificationGroup.sElevation, GetType(Single), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(ElevationModificationGroup.sElevationType, ElevationModificationGroup.sElevationType, GetType(ElevationModificationType), Nothing, DataColumnViewState.FreeRange, False)
    End Sub

    Protected Overrides Sub LoadFeatureTable()
        ' A missing file, or a missing group on the next lines, leaves the table empty without
        ' raising an error.
        If String.IsNullOrEmpty(SourceFilename) OrElse Not SourceFileExists Then Return
        Try
            Using hr As New H5Assist.VB.H5Reader(SourceFilename)
                If Not hr.ExistsAsGroup(HDFGroup) Then Return
                HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroup & "/Polygon", False, False)
                If hr.ExistsAsDataset(HDFGroup & "/Attributes") Then ReadManagedColumns(hr, HDFGroup & "/Attributes")
            End Using
        Catch ex As Exception
            ' Failures are reported through ErrorMessage rather than thrown to the caller.
            ErrorMessage = "Could not load layer: " & ex.Message
        End Try
    End Sub

    Protected Overrides Function SaveFeatureTableInternal() As Boolean
        If Not IsFeatureTableLoaded() OrElse String.IsNullOrEmpty(SourceFilename) Then Return False
        ' An empty layer with no file on disk counts as saved, so no file is created just to hold
        ' nothing.
        If FeatureCount() = 0 AndAlso Not SourceFileExists Then Return True
        Try
            Using hw As New H5Assist.VB.H5Writer(SourceFilename)
                HDF5Storage.WritePolygonFeatures(Me, hw, HDFGroup & "/Polygon")
                WriteManagedColumns(hw, HDFGroup & "/Attributes")
                hw.WriteAttribute(HDFGroup, ElevationModificationGroup.HDFTypeAttribute, ModificationType)
            End Using
        Catch ex As Exception
            ErrorMessage = "Could not save layer: " & ex.Message
            Return False
        End Try
        Return True
    End Function

    Public Function GetElevationModificationValue(fid As Integer) As Single
        ' Returns NaN when the value is unset. GetModifiedElevation then yields NaN when the
        ' polygon has no usable control points, and the Obstruct methods leave those values alone.
        Return FeatureTable.GetSingle(fid, ElevationModificationGroup.sElevation, Single.NaN)
    End Function

    Public Sub SetElevationModificationValue(fid As Integer, value As Single)
        FeatureRow(fid)(ElevationModificationGroup.sElevation) = value
    End Sub

    Public Function GetElevationModificationType(fid As Integer) As ElevationModificationType
        Dim v = FeatureRow(fid).Item(ElevationModificationGroup.sElevationType)
        ' Rows with no stored type fall back to the group's default type.
        If v Is Nothing OrElse IsDBNull(v) Then Return ElevationModificationGroup.DefaultModType
        Return CType(v, ElevationModificationType)
    End Function

    Public Sub SetElevationModificationType(fid As Integer, modType As ElevationModificationType)
        FeatureRow(fid)(ElevationModificationGroup.sElevationType) = modType
    End Sub

    ''' <summary>
    ''' The new elevation of polygon fid at pt: inverse squared distance weighting of the control
    ''' points inside the polygon, else its Elevation Value (NaN when unset).
    ''' </summary>
    Public Function GetModifiedElevation(fid As Integer, pgon As Polygon, pt As PointM) As Single
        ' Worked example: a control point of 10 at distance 1 (d2 = 1) and one of 20 at distance 2
        ' (d2 = 4) give wSum = 1.25 and vSum = 15, so the result is 12.
        Dim wSum = 0.0, vSum = 0.0
        For i = 0 To ControlPoints.FeatureCount - 1
            Dim cp = ControlPoints.Point(i)
            Dim z = ControlPoints.GetElevation(i)
            ' Control points with a NaN elevation, or lying outside this polygon, add nothing.
            ' Every control point of the layer is tested for each location asked about.
            If Single.IsNaN(z) OrElse Not pgon.Contains(New PointM(cp.X, cp.Y)) Then Continue For
            Dim d2 = (cp.X - pt.X) ^ 2 + (cp.Y - pt.Y) ^ 2
            ' A control point exactly at pt returns its own elevation, which also keeps the
            ' weights from dividing by zero.
            If d2 = 0 Then Return z
            wSum += 1 / d2
            vSum += z / d2
        Next
        ' wSum stays 0 only when no control point qualified, and then the polygon's Elevation
        ' Value is used instead.
        If wSum > 0 Then Return CSng(vSum / wSum)
        Return GetElevationModificationValue(fid)
    End Function

    Public Sub ObstructRaster(raster As RasterM, values() As Single) Implements IElevationModificationLayer.ObstructRaster
        ' Polygons are applied in fid order. Where polygons overlap, a later polygon combines with
        ' the value an earlier one already wrote.
        For fid = 0 To FeatureCount() - 1
            Dim pgon = Me.Polygon(fid)
            If Not RasMapperLib.Polygon.IsValidPolygon(pgon) Then Continue For
            Dim ext = pgon.GetExtent()
            If Not raster.Overlaps(ext) Then Continue For
            Dim mt = GetElevationModificationType(fid)
            ' Only the rows and columns under the polygon's extent are visited. Each cell is then
            ' included or skipped by whether its center is inside the polygon.
            Dim rr = raster.RowColRange(ext, True)
            For row = rr.MinRow To rr.MaxRow
                For col = rr.MinCol To rr.MaxCol
                    Dim c = raster.CellCenter(row, col)
                    If Not pgon.Contains(c) Then Continue For
                    Dim z = GetModifiedElevation(fid, pgon, c)
                    If Single.IsNaN(z) Then Continue For
                    Dim idx = raster.CellIndex(row, col)
                    ' GetReplacementValue decides, from the Elevation Type, how the new elevation
                    ' combines with the existing cell value.
                    values(idx) = ElevationModificationGroup.GetReplacementValue(values(idx), mt, z)
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Profile points whose place along the line falls inside a polygon get the new elevation there.
    ''' </summary>
    Public Sub ObstructProfiles(polylines As IList(Of Polyline), profiles As IList(Of Profile)) Implements IElevationModificationLayer.ObstructProfiles
        For fid = 0 To FeatureCount() - 1
            Dim pgon = Me.Polygon(fid)
            If Not RasMapperLib.Polygon.IsValidPolygon(pgon) Then Continue For
            Dim ext = pgon.GetExtent()
            Dim mt = GetElevationModificationType(fid)
            For j = 0 To polylines.Count - 1
                Dim line = polylines(j)
                If Not ext.Overlaps(line) Then Continue For
                ' profiles(j) must belong to polylines(j), because the two lists are matched by
                ' position.
                Dim pf = profiles(j)
                For k = 0 To pf.Count - 1
                    Dim p2 = pf(k)
                    ' A profile point's X is its distance along the line. It is turned into a map
                    ' location so it can be tested against the polygon.
                    Dim pop = line.PointAtDistance(p2.X)
                    If pop Is Nothing OrElse Not pop.IsValid() OrElse Not pgon.Contains(pop.PointM) Then Continue For
                    Dim z = GetModifiedElevation(fid, pgon, pop.PointM)
                    If Single.IsNaN(z) Then Continue For
                    p2.Y = ElevationModificationGroup.GetReplacementValue(p2.Y, mt, z)
                    ' The point was read into a local, so it is stored back into the profile after
                    ' its Y changes.
                    pf(k) = p2
                Next
            Next
        Next
    End Sub

    Public Sub ObstructPoints(points As IPoints, valuesPerPoint() As Single, pointSpIdx As SpatialIndex(Of Integer)) Implements IElevationModificationLayer.ObstructPoints
        For fid = 0 To FeatureCount() - 1
            Dim pgon = Me.Polygon(fid)
            If Not RasMapperLib.Polygon.IsValidPolygon(pgon) Then Continue For
            Dim mt = GetElevationModificationType(fid)
            For i = 0 To points.PointMCount - 1
                Dim pt = points.PointM(i)
                ' Every point is tested against every valid polygon.
                If Not pgon.Contains(pt) Then Continue For
                Dim z = GetModifiedElevation(fid, pgon, pt)
                If Not Single.IsNaN(z) Then valuesPerPoint(i) = ElevationModificationGroup.GetReplacementValue(valuesPerPoint(i), mt, z)
            Next
        Next
    End Sub

#Region "IContainsControlPointsLayer"
    Private Function IContainsControlPointsLayer_FeatureCount() As Integer Implements IContainsControlPointsLayer.FeatureCount
        Return FeatureCount()
    End Function

    Public Function NearestPointOnPolyline(idx As Integer, pt As PointM) As PointOnPolyline Implements IContainsControlPointsLayer.NearestPointOnPolyline
        ' The nearest point is found on the outline of polygon idx.
        Return Me.Polygon(idx).NearestPointOnPolyline(pt)
    End Function

    ''' <summary>
    ''' How near a control point must be to a perimeter to sit on it: a thousandth of the polygon's size.
    ''' </summary>
    Public Function GetElevPtTolerance(fid As Integer) As Single Implements IContainsControlPointsLayer.GetElevPtTolerance
        Dim ext = Me.Polygon(fid).GetExtent()
        ' Worked example: an extent 500 wide and 200 high gives a tolerance of 0.5.
        Return CSng(Math.Max(ext.Width, ext.Height) / 1000)
    End Function

    ''' <summary>
    ''' The terrain under pt, without this edit when useObstructions is False.
    ''' </summary>
    Public Function GetLayerValueAtPoint(pt As PointM, useObstructions As Boolean) As Single Implements IContainsControlPointsLayer.GetLayerValueAtPoint
        ' With no terrain layer there is nothing to sample, so NaN is returned.
        If _terrainLayer Is Nothing Then Return Single.NaN
        ' The point is wrapped in a one-element array and the single result is read back.
        Return _terrainLayer.ComputePointElevations({pt}, useObstructions)(0)
    End Function

    ''' <summary>
    ''' For each polygon that holds the control point, the nearest point of its perimeter.
    ''' </summary>
    Public Function GetElevationChangingPointOnAllPerimeters(crtlPtFID As Integer) As Dictionary(Of Integer, PointM) Implements IContainsControlPointsLayer.GetElevationChangingPointOnAllPerimeters
        Dim result As New Dictionary(Of Integer, PointM)
        Dim cp = ControlPoints.Point(crtlPtFID)
        ' Only X and Y of the control point are used for the containment and nearest-point tests.
        Dim pt As New PointM(cp.X, cp.Y)
        For fid = 0 To FeatureCount() - 1
            Dim pgon = Me.Polygon(fid)
            If Not RasMapperLib.Polygon.IsValidPolygon(pgon) OrElse Not pgon.Contains(pt) Then Continue For
            ' The result is keyed by polygon fid. It is empty when no valid polygon contains the
            ' control point.
            result(fid) = pgon.NearestPointOnPolyline(pt).PointM
        Next
        Return result
    End Function

    ''' <summary>
    ''' Control points change the surface of the polygons, so the layer's features count as changed.
    ''' </summary>
    Public Sub ControlPointsChanged(sender As Object, args As FeatureChangedEventArgs) Implements IContainsControlPointsLayer.ControlPointsChanged
        ' Any polygon may hold the changed control point, so every fid is reported as modified. No
        ' event is raised when the layer has no polygons.
        If FeatureCount() > 0 Then OnFeatureChanged(New FeatureChangedEventArgs(Enumerable.Range(0, FeatureCount()), FeatureChangedType.FeatureModified))
    End Sub
#End Region
End Class
