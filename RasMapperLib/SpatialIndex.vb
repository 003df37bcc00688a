' Buckets keys of type T into the cells of a regular grid (a RasterM), so that geometry queries
' only have to look at the keys stored in the cells they touch. Add overloads map points,
' segments, polylines, polygons and extents to cell indices, and GetElements overloads read those
' cells back, removing repeats where asked. Bins are one list per cell in row-major order (index =
' row * Cols + col), which Resize, WriteRaster and the segment-buffer query rely on. Resize grows
' the grid outward by whole cells and moves the existing lists across, so the other members must
' be used against the current grid after a resize.
Option Strict On
Option Explicit On
Imports Geospatial
Imports Geospatial.Rasters
Imports Geospatial.Vectors

<System.Runtime.InteropServices.ComVisible(False)>
Public Class SpatialIndex(Of T)

    ''' <summary>
    ''' Grid that defines the bins; replaced by a larger grid whenever Resize succeeds.
    ''' </summary>
    Protected _raster As RasterM
    ''' <summary>
    ''' One list per grid cell, in row-major order; each list holds every key added to that cell,
    ''' including repeats.
    ''' </summary>
    Protected _bins() As List(Of T)
    ''' <summary>
    ''' Rasterizer bound to the current grid; Resize rebuilds it so that segment cell indices match
    ''' the new layout.
    ''' </summary>
    Private _rasterizeSegment As RasterizeSegment
    Private _rasterizePolygon As RasterizePolygon

    ''' <summary>
    ''' Index can only be expanded if the number of bins after expanding is less than this.
    ''' </summary>
    Public MaxResizedBinCount As Integer

    ''' <summary>
    ''' Exposes the live grid; after a Resize this is a different object than before.
    ''' </summary>
    Public ReadOnly Property Raster As RasterM
        Get
            Return _raster
        End Get
    End Property

    ''' <summary>
    ''' The grid itself serves as the index's extent.
    ''' </summary>
    Public ReadOnly Property Extent As IExtent
        Get
            Return _raster
        End Get
    End Property

    ''' <summary>
    ''' The live bin array; changing these lists changes the index directly.
    ''' </summary>
    Public ReadOnly Property Bins As List(Of T)()
        Get
            Return _bins
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list for the cell at row r and column c; it is not a copy.
    ''' </summary>
    Default Public ReadOnly Property Bin(ByVal r As Integer, ByVal c As Integer) As List(Of T)
        Get
            Return _bins(_raster.CellIndex(r, c))
        End Get
    End Property


    ''' <summary>
    ''' Builds a small placeholder index whose grid is capped at one bin.
    ''' </summary>
    Public Shared Function DefaultSpatialIndex(Of K)() As SpatialIndex(Of K)
        Return New SpatialIndex(Of K)(New Extent(1, 0, 1, 0), 1)
    End Function

    ''' <summary>
    ''' ComputeRasterM chooses the grid that covers the extent, using maxBinCount as the bin budget.
    ''' </summary>
    Public Sub New(ByVal extent As IExtent, Optional ByVal maxBinCount As Integer = 4096)
        Initialize(RasterM.ComputeRasterM(maxBinCount, extent))
    End Sub

    Public Sub New(ByVal binRaster As RasterM)
        Initialize(binRaster)
    End Sub

    ''' <summary>
    ''' Every constructor runs this, so each bin is an empty list rather than Nothing and the growth
    ''' limit starts at twice the first cell count.
    ''' </summary>
    Private Sub Initialize(ByVal raster As RasterM)
        ' The index keeps its own copy of the grid, so later changes to the caller's raster do not
        ' move the bins.
        _raster = raster.Copy()
        ReDim _bins(_raster.CellCount - 1)
        For i = 0 To _bins.Count - 1
            _bins(i) = New List(Of T)
        Next
        _rasterizeSegment = New RasterizeSegment(_raster)
        _rasterizePolygon = New RasterizePolygon(_raster)
        ' Set once, from the starting grid; Resize never raises it, so the total growth allowed
        ' stays tied to the original size.
        MaxResizedBinCount = _raster.CellCount * 2
    End Sub

    ''' <summary>
    ''' This gives the capability to expand this data structure dynamically.
    ''' </summary>
    ''' <returns>True if the resize was made, false if not.</returns>
    ''' <remarks>
    ''' Note - there are cases where a line can be contained yet neither point is within bounds, but these occur so rarely that we can safely ignore them... 
    ''' </remarks>
    Public Function Resize(ByVal ext As Extent) As Boolean
        ' Grows to take in both corners. With AndAlso, the second corner is skipped if the first
        ' fails, and a first expansion that succeeded stays in place even when the second fails.
        Return Resize(ext.Left, ext.Top) AndAlso Resize(ext.Right, ext.Bottom)
    End Function

    Public Function Resize(ByVal seg As SegmentM) As Boolean
        Return Resize(seg.A.X, seg.A.Y) AndAlso Resize(seg.B.X, seg.B.Y)
    End Function

    Public Function Resize(ByVal pline As Polyline) As Boolean
        Return Resize(pline.GetExtent())
    End Function

    ''' <summary>
    ''' Returns True with no change when the point is already inside. Otherwise it counts how many
    ''' whole cells are needed on each side to reach the point.
    ''' </summary>
    Public Function Resize(ByVal x As Double, ByVal y As Double) As Boolean
        If _raster.Contains(x, y) Then Return True
        Dim tilesLeft, tilesRight, tilesUp, tilesDown As Integer
        GetBinExpansion(x, y, tilesLeft, tilesRight, tilesUp, tilesDown)
        Return Resize(tilesLeft, tilesRight, tilesUp, tilesDown)
    End Function

    ''' <summary>
    ''' Pads the grid by whole cells on each side and keeps the cell size, so every old cell keeps
    ''' its world position and its list. Example: a 10x10 grid with cell size 1, left 0 and top 10,
    ''' given tilesLeft 3, becomes 13 columns with left -3; old cell (r, c) moves to (r, c + 3).
    ''' Returns False with nothing changed when the new count is above MaxResizedBinCount.
    ''' </summary>
    Public Function Resize(ByVal tilesLeft As Integer, ByVal tilesRight As Integer, ByVal tilesUp As Integer, ByVal tilesDown As Integer) As Boolean
        Dim cols As Integer = _raster.Cols + tilesLeft + tilesRight
        Dim rows As Integer = _raster.Rows + tilesUp + tilesDown
        Dim newCount As Integer = cols * rows

        If newCount > MaxResizedBinCount Then Return False

        Dim left As Double = _raster.Left
        Dim top As Double = _raster.Top

        ' Rows count downward from Top, so growing upward raises Top and growing left lowers Left;
        ' growing right or down only adds cells at the far end.
        Dim newLeft = left - tilesLeft * _raster.CellSize
        Dim newTop = top + tilesUp * _raster.CellSize

        Dim newBinRaster As New RasterM(New PointM(newLeft, newTop), rows, cols, _raster.CellSize)

        Dim count As Integer = _bins.Sum(Function(a) a.Count)

        Dim newBins(newCount - 1) As List(Of T)

        For r = 0 To rows - 1
            For c = 0 To cols - 1
                ' New bins use the new column count for their row-major index, while old bins use
                ' the old one.
                Dim newIndex = r * cols + c

                Dim oldRow = r - tilesUp
                Dim oldCol = c - tilesLeft

                'If we are out of bounds on the original, then set this bin to a new list of T.
                If oldCol < 0 OrElse oldCol >= _raster.Cols OrElse oldRow < 0 OrElse oldRow >= _raster.Rows Then
                    newBins(newIndex) = New List(Of T)
                    Continue For
                End If

                Dim oldIndex = oldRow * _raster.Cols + oldCol
                ' The existing list object is moved, not copied, so references taken earlier from
                ' Bin or GetElements(x, y) still point at the same cell's list.
                newBins(newIndex) = _bins(oldIndex)
            Next
        Next

        _raster = newBinRaster
        _rasterizeSegment = New RasterizeSegment(_raster)
        _bins = newBins
        Dim countAfterResize As Integer = _bins.Sum(Function(a) a.Count)
        Return True
    End Function

    ''' <summary>
    ''' Gives the bin count Resize(addX, addY) would produce, without changing anything, so callers
    ''' can test it against MaxResizedBinCount first.
    ''' </summary>
    Public Function NewBinCount(addX As Double, addY As Double) As Integer
        'Determine the new row/col dimensions
        Dim tilesLeft, tilesRight, tilesUp, tilesDown As Integer
        GetBinExpansion(addX, addY, tilesLeft, tilesRight, tilesUp, tilesDown)
        Return (_raster.Cols + tilesLeft + tilesRight) * (_raster.Rows + tilesUp + tilesDown)
    End Function

    ''' <summary>
    ''' Each out-parameter is set only when the point lies beyond that side, so callers must pass
    ''' zeroed variables. An axis grows on at most one side. Example: cell size 2 and x 3 units left
    ''' of Left gives Ceiling(1.5) = 2 columns on the left.
    ''' </summary>
    Private Sub GetBinExpansion(ByVal x As Double, ByVal y As Double, ByRef tilesLeft As Integer, ByRef tilesRight As Integer, ByRef tilesUp As Integer, ByRef tilesDown As Integer)
        Dim size As Double = _raster.CellSize
        If x < _raster.Left Then
            Dim widthOfData As Double = _raster.Left - x
            tilesLeft = CInt(Math.Ceiling(widthOfData / size))
        ElseIf x > _raster.Right Then
            Dim widthOfData As Double = x - _raster.Right
            tilesRight = CInt(Math.Ceiling(widthOfData / size))
        End If
        If y < _raster.Bottom Then
            Dim heightOfData As Double = _raster.Bottom - y
            tilesDown = CInt(Math.Ceiling(heightOfData / size))
        ElseIf y > _raster.Top Then
            Dim heightOfData As Double = y - _raster.Top
            tilesUp = CInt(Math.Ceiling(heightOfData / size))
        End If
    End Sub

    ''' <summary>
    ''' Grows the grid to take the point if needed. It returns False, adding nothing, when that
    ''' would pass the bin limit.
    ''' </summary>
    Public Function TryAddWithResize(ByVal point As PointM, ByVal key As T) As Boolean
        If Not Resize(point.X, point.Y) Then Return False
        _bins(_raster.CellIndex(point)).Add(key)
        Return True
    End Function

    Public Sub Add(ByVal segment As SegmentM, ByVal key As T)
        ' The key goes into each cell the rasterizer reports for the segment, so a long segment
        ' lands in many bins.
        _rasterizeSegment.ComputeCells(segment, Sub(n) _bins(n).Add(key))
    End Sub

    ''' <summary>
    ''' A key can enter a shared cell once per segment, so a bin may hold the same key more than
    ''' once.
    ''' </summary>
    Public Sub Add(ByVal polyline As Polyline, ByVal key As T)
        For i = 0 To polyline.SegmentCount - 1
            Add(polyline.Segment(i), key)
        Next
    End Sub

    ''' <summary>
    ''' No bounds or undefined check is made here; callers that cannot guarantee the point is inside
    ''' use AddInBounds or TryAddWithResize.
    ''' </summary>
    Public Sub Add(ByVal point As PointM, ByVal key As T)
        _bins(_raster.CellIndex(point)).Add(key)
    End Sub

    Public Sub Add(ByVal point As Point, ByVal key As T)
        ' Undefined points are skipped silently.
        If Not point.PointM().IsUndefined() Then _bins(_raster.CellIndex(point)).Add(key)
    End Sub

    Public Sub Add(ByVal point As Point2Double, ByVal key As T)
        If Not point.IsUndefined Then _bins(_raster.CellIndex(point)).Add(key)
    End Sub

    Public Sub Add(ByVal x As Double, ByVal y As Double, ByVal key As T)
        _bins(_raster.CellIndex(x, y)).Add(key)
    End Sub

    Public Sub Add(ByVal points As IPoints, ByVal key As T)
        For i = 0 To points.PointMCount - 1
            Add(points.PointM(i), key)
        Next
    End Sub

    ''' <summary>
    ''' Fills every cell of the row/column range that RowColRange returns for the extent.
    ''' </summary>
    Public Sub Add(ByVal extent As Extent, ByVal key As T)
        Dim rcr As RowColRangeM = _raster.RowColRange(extent, True)
        For r As Integer = rcr.MinRow To rcr.MaxRow
            For c As Integer = rcr.MinCol To rcr.MaxCol
                Dim index As Integer = _raster.CellIndex(r, c)
                _bins(index).Add(key)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Copies all stored points except the last into a polygon type from the Geospatial library,
    ''' then rasterizes it.
    ''' </summary>
    Public Sub Add(ByVal polygon As Polygon, ByVal key As T)
        Dim diminished_pts As New List(Of Geospatial.Vectors.Point)
        For i = 0 To polygon.PointMCount() - 2
            diminished_pts.Add(New Geospatial.Vectors.Point(polygon.PointM(i).X, polygon.PointM(i).Y))
        Next
        Dim pol As New Geospatial.Vectors.Polygon(diminished_pts)

        ' One flag per cell in the same row-major order as _bins, so flag i maps straight to bin
        ' i.
        Dim cellsCoveredOrNot(_raster.Cols * _raster.Rows - 1) As Boolean
        Dim rastDef As New Geospatial.Rasters.RasterDefinition(New Geospatial.Vectors.Point(_raster.Left, _raster.Top), _raster.CellSize, _raster.Rows, _raster.Cols)
        ' PartialPixelCovered marks any cell the polygon touches, even slightly. If rasterizing
        ' reports failure, the key goes into every cell of the polygon's extent instead.
        If pol.Rasterize(rastDef, cellsCoveredOrNot, Geospatial.Rasters.PixelRangeOptions.PartialPixelCovered) Then
            For bin As Integer = 0 To _bins.Length - 1
                If cellsCoveredOrNot(bin) Then
                    _bins(bin).Add(key)
                End If
            Next
        Else
            polygon.ComputeExtent()
            Add(polygon.ComputeExtent(), key)
        End If
    End Sub

    ''' <summary>
    ''' Tests run in this order and the first match wins, so a value matching more than one test is
    ''' indexed by the earliest one. Unlisted feature types throw.
    ''' </summary>
    Public Sub Add(ByVal feature As Feature, ByVal key As T)
        If TypeOf feature Is Extent Then
            Add(CType(feature, Extent), key)
        ElseIf TypeOf feature Is Point Then
            Add(CType(feature, Point), key)
        ElseIf TypeOf feature Is Polygon Then
            Add(CType(feature, Polygon), key)
        ElseIf TypeOf feature Is Polyline Then
            Add(CType(feature, Polyline), key)
        ElseIf TypeOf feature Is IPoints Then
            Add(CType(feature, IPoints), key)
        Else
            Throw New System.NotImplementedException("This feature is not supported in SpatialIndex.")
        End If
    End Sub

    ''' <summary>
    ''' Chooses the overload from overrideType and not from the runtime type. The CType cast throws
    ''' InvalidCastException if the feature cannot be converted to that type.
    ''' </summary>
    Public Sub Add(ByVal feature As Feature, ByVal key As T, overrideType As Type)
        If overrideType Is GetType(Extent) Then
            Add(CType(feature, Extent), key)
        ElseIf overrideType Is GetType(Geospatial.Vectors.Point) Then
            Add(CType(feature, Point), key)
        ElseIf overrideType Is GetType(Polygon) Then
            Add(CType(feature, Polygon), key)
        ElseIf overrideType Is GetType(Polyline) Then
            Add(CType(feature, Polyline), key)
        ElseIf overrideType Is GetType(IPoints) Then
            Add(CType(feature, IPoints), key)
        Else
            Throw New System.NotImplementedException("This feature is not supported in SpatialIndex.")
        End If
    End Sub


    ''' <summary>
    ''' Only adds if the point is inside the bounds.
    ''' </summary>
    ''' <param name="key">The value of the bin.</param>
    Public Sub AddInBounds(ByVal pt As PointM, ByVal key As T)
        If _raster.Contains(pt) Then Add(pt, key)
    End Sub

    ''' <summary>
    ''' Inside the grid this returns the cell's live list, so changes to the result change the
    ''' index. Outside, it returns a new empty list.
    ''' </summary>
    Public Function GetElements(ByVal x As Double, ByVal y As Double) As List(Of T)
        If _raster.Contains(x, y) Then
            Dim binIndex As Integer = _raster.CellIndex(x, y)
            Return _bins(binIndex)
        Else
            Return New List(Of T)
        End If
    End Function

    Public Function GetElements(ByVal ptm As PointM) As List(Of T)
        Return GetElements(ptm.X, ptm.Y)
    End Function

    ''' <summary>
    ''' Collects keys from each cell of the segment after it is clipped to the grid. Distinct is
    ''' skipped when at most one cell contributed, so repeats stored inside a single bin remain in
    ''' that case.
    ''' </summary>
    Public Function GetElements(ByVal segment As SegmentM) As List(Of T)
        Dim uniqueBins As New List(Of T)
        Dim count As Integer = 0
        If segment.ClipToExtent(_raster) Then
            _rasterizeSegment.ComputeCells(segment,
                Sub(n)
                    If _bins(n) IsNot Nothing Then
                        uniqueBins.AddRange(_bins(n))
                        count += 1
                    End If
                End Sub)
        End If
        If count <= 1 Then Return uniqueBins
        Return uniqueBins.Distinct.ToList
    End Function

    ''' <summary>
    ''' Gets the elementlists as well as the range of the bin indices.
    ''' </summary>
    ''' <param name="segment">The segment to search against.</param>
    ''' <returns>A list of the element lists that the segment passes through.</returns>
    ''' <remarks>This function is typically used to help build the segment graph in the viewshed algorithm.</remarks>
    Public Function GetElementsAndBinRange(ByVal segment As SegmentM, ByRef binIndices As List(Of Integer)) As List(Of List(Of T))
        Dim uniqueBins As New List(Of List(Of T))
        Dim cellIndices As New List(Of Integer)
        If segment.ClipToExtent(_raster) Then
            _rasterizeSegment.ComputeCells(segment,
                Sub(n)
                    If _bins(n) IsNot Nothing Then
                        uniqueBins.Add(New List(Of T)(_bins(n)))
                        cellIndices.Add(n)
                    End If
                End Sub)
        End If
        binIndices = cellIndices
        Return uniqueBins
    End Function

    ''' <summary>
    ''' Diagnostic scan that reports only the first bin holding the item, with that cell's centre
    ''' and the cell size.
    ''' </summary>
    Public Function Find(ByVal item As T) As String
        For i = 0 To Bins.Count - 1
            If Bins(i).Contains(item) Then
                Return "Item " & item.ToString & " found in bin " & i.ToString & ", at " & Raster.CellCenter(i).ToCSString & " (cellsize = " & Raster.CellSize.ToString & ")"
            End If
        Next
        Return "Item not found"
    End Function

    ''' <summary>
    ''' Like the single-segment GetElements, but returns each key once per crossed cell that holds
    ''' it, with no duplicate removal.
    ''' </summary>
    Public Function GetElementsWithDupes(ByVal segment As SegmentM) As List(Of T)
        Dim wDupes As New List(Of T)
        If segment.ClipToExtent(_raster) Then
            _rasterizeSegment.ComputeCells(segment,
                Sub(n)
                    If _bins(n) IsNot Nothing Then
                        wDupes.AddRange(_bins(n))
                    End If
                End Sub)
        End If
        Return wDupes
    End Function


    ''' <summary>
    ''' Reads only the first part of the polyline. Cell indices are gathered first and deduplicated,
    ''' so each bin is read once even where segments share cells.
    ''' </summary>
    Public Function GetElements(ByVal pline As Polyline) As List(Of T)
        Dim binList As New List(Of Integer)
        Dim uniqueBins As New List(Of T)
        For Each seg As SegmentM In pline.Segments(0)
            If seg.ClipToExtent(_raster) Then
                _rasterizeSegment.ComputeCells(seg, Sub(n)
                                                        binList.Add(n)
                                                    End Sub)
            End If
        Next
        For Each bin As Integer In binList.Distinct
            If _bins(bin) IsNot Nothing Then
                uniqueBins.AddRange(_bins(bin))
            End If
        Next
        Return uniqueBins.Distinct.ToList

    End Function

    Public Function GetElements(ByVal pgon As Polygon) As List(Of T)
        Throw New Exception("Don't call this. It doesn't work. It's here to make sure you don't accidentally call the polyline version.")
    End Function


#Region "Aggregate Overloads"
    ''' <summary>
    ''' Finds keys near a segment by rasterizing a rectangle around it, extended by distance past
    ''' both ends and to both sides. Segments shorter than four cells use the plain bounding-box
    ''' query instead, with the box widened by distance. NaN, zero and negative distances throw.
    ''' </summary>
    Public Function GetElements(ByVal segment As SegmentM, distance As Double) As List(Of T)
        If Double.IsNaN(distance) OrElse distance <= 0 Then Throw New ArgumentException("distance")
        If segment.Length < 4 * _raster.CellSize Then Return GetElements(segment.MinX - distance, segment.MaxX + distance, segment.MinY - distance, segment.MaxY + distance, True)
        Dim rv As New List(Of T)
        Dim pixelLatch(_raster.Rows - 1, _raster.Cols - 1) As Boolean
        Dim i_pixelSegMinRow, i_pixelSegMaxRow As Integer
        ' Start inverted so that if no cell is latched the row loops below do nothing and an empty
        ' list comes back.
        Dim i_pixelSegMinRow_init = Integer.MaxValue
        Dim i_pixelSegMaxRow_init = Integer.MinValue
        i_pixelSegMinRow = i_pixelSegMinRow_init
        i_pixelSegMaxRow = i_pixelSegMaxRow_init

        ' propX runs along the segment and perpY across it, each scaled to distance.
        Dim propX = segment.UnitVector.Ratio(distance)
        Dim perpY = segment.PerpendicularUnitVector.Ratio(distance)

        ' Corners in order around the rectangle. Example: A (0,0), B (10,0), distance 1,
        ' perpendicular (0,1) gives (-1,1), (11,1), (11,-1), (-1,-1).
        Dim x1 = segment.A.Translate(-propX.X + perpY.X, -propX.Y + perpY.Y)
        Dim x2 = segment.B.Translate(propX.X + perpY.X, propX.Y + perpY.Y)
        Dim x3 = segment.B.Translate(propX.X - perpY.X, propX.Y - perpY.Y)
        Dim x4 = segment.A.Translate(-propX.X - perpY.X, -propX.Y - perpY.Y)

        Dim seg1 As New SegmentM(x1, x2)
        Dim seg2 As New SegmentM(x2, x3)
        Dim seg3 As New SegmentM(x3, x4)
        Dim seg4 As New SegmentM(x4, x1)

        ' Latches the cells crossed by each of the four edges and records the lowest and highest
        ' row touched.
        _rasterizeSegment.ComputeCells(seg1,
                Sub(row, col)
                    pixelLatch(row, col) = True
                    If row < i_pixelSegMinRow Then i_pixelSegMinRow = row
                    If row > i_pixelSegMaxRow Then i_pixelSegMaxRow = row
                End Sub, 0)
        _rasterizeSegment.ComputeCells(seg2,
                Sub(row, col)
                    pixelLatch(row, col) = True
                    If row < i_pixelSegMinRow Then i_pixelSegMinRow = row
                    If row > i_pixelSegMaxRow Then i_pixelSegMaxRow = row
                End Sub, 0)
        _rasterizeSegment.ComputeCells(seg3,
                Sub(row, col)
                    pixelLatch(row, col) = True
                    If row < i_pixelSegMinRow Then i_pixelSegMinRow = row
                    If row > i_pixelSegMaxRow Then i_pixelSegMaxRow = row
                End Sub, 0)
        _rasterizeSegment.ComputeCells(seg4,
                Sub(row, col)
                    pixelLatch(row, col) = True
                    If row < i_pixelSegMinRow Then i_pixelSegMinRow = row
                    If row > i_pixelSegMaxRow Then i_pixelSegMaxRow = row
                End Sub, 0)
        'Fill in all values in any row between two latched pixels.
        For row = i_pixelSegMinRow To i_pixelSegMaxRow
            ' The rectangle is convex, so in each row its cells lie between the first and last
            ' latched column. A row with one latched cell keeps maxCol at -1 and the fill loop
            ' skips it.
            Dim minCol As Integer = -1
            Dim maxCol As Integer = -1
            For col = 0 To _raster.Cols - 1
                If Not pixelLatch(row, col) Then Continue For
                If minCol = -1 Then
                    minCol = col
                Else
                    maxCol = col
                End If
            Next
            If minCol = -1 Then Continue For
            For col = minCol + 1 To maxCol - 1
                pixelLatch(row, col) = True
            Next
        Next
        For row = i_pixelSegMinRow To i_pixelSegMaxRow
            For col = 0 To _raster.Cols - 1
                If Not pixelLatch(row, col) Then Continue For
                ' Direct row-major indexing; this relies on the latched rows and columns lying
                ' inside the grid.
                rv.AddRange(_bins(row * _raster.Cols + col))
            Next
        Next
        Return rv.Distinct.ToList
    End Function

    ''' <summary>
    ''' Square window of half-width distance around the point; the overload below does the same for
    ''' a PointM.
    ''' </summary>
    Public Function GetElements(ByVal x As Double, ByVal y As Double, distance As Double, Optional ensureDistinct As Boolean = True) As List(Of T)
        Return GetElements(x - distance, x + distance, y - distance, y + distance, ensureDistinct)
    End Function

    Public Function GetElements(ByVal ptm As PointM, distance As Double, Optional ensureDistinct As Boolean = True) As List(Of T)
        Return GetElements(ptm.X - distance, ptm.X + distance, ptm.Y - distance, ptm.Y + distance, ensureDistinct)
    End Function

    ''' <summary>
    ''' Points outside the grid are skipped, and cell indices are deduplicated so each bin is read
    ''' only once.
    ''' </summary>
    Public Function GetElementsAtPoints(pts As IPoints, Optional ensureDistinct As Boolean = True) As List(Of T)
        Dim indices As New List(Of Integer)
        For i = 0 To pts.PointMCount - 1
            Dim ptm As PointM = pts.PointM(i)
            If Not _raster.Contains(ptm) Then Continue For
            Dim idx As Integer = _raster.CellIndex(ptm)
            indices.Add(idx)
        Next
        Dim elements As New List(Of T)
        For Each idx In indices.Distinct
            elements.AddRange(_bins(idx))
        Next
        If ensureDistinct Then Return elements.Distinct.ToList()
        Return elements
    End Function

    ''' <summary>
    ''' Splits the cells under the extent's row/column range into border cells (partial) and
    ''' interior cells (complete). Rows and columns outside the grid are skipped. Borders are judged
    ''' against the unclipped range, so a grid-edge cell counts as complete when the extent runs
    ''' past that edge.
    ''' </summary>
    Public Sub GetBinRange(ByVal ext As IExtent, ByRef completelyCoveredBins As List(Of Integer), ByRef partiallyCoveredBins As List(Of Integer))
        completelyCoveredBins = New List(Of Integer)
        partiallyCoveredBins = New List(Of Integer)
        If _raster.Overlaps(ext.MinX, ext.MaxX, ext.MinY, ext.MaxY) Then
            Dim rcRange = _raster.RowColRange(ext.MinX, ext.MaxX, ext.MinY, ext.MaxY, False)
            For r = rcRange.MinRow To rcRange.MaxRow
                If r < 0 Then Continue For
                If r >= Raster.Rows Then Exit For
                Dim isMinMaxRow = r = rcRange.MinRow OrElse r = rcRange.MaxRow
                For c = rcRange.MinCol To rcRange.MaxCol
                    If c < 0 Then Continue For
                    If c >= Raster.Cols Then Exit For
                    If isMinMaxRow OrElse c = rcRange.MinCol OrElse c = rcRange.MaxCol Then
                        partiallyCoveredBins.Add(Raster.CellIndex(r, c))
                    Else
                        completelyCoveredBins.Add(Raster.CellIndex(r, c))
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Tests each candidate cell against the polygon itself: complete when the polygon contains the
    ''' cell's extent, partial when their areas only intersect. Cells that merely sit inside the
    ''' bounding box are left out.
    ''' </summary>
    Public Sub GetBinRange(ByVal pgon As Polygon, ByRef completelyCoveredBins As List(Of Integer), ByRef partiallyCoveredBins As List(Of Integer))
        completelyCoveredBins = New List(Of Integer)
        partiallyCoveredBins = New List(Of Integer)
        Dim ext = pgon.ComputeExtent
        If _raster.Overlaps(ext.MinX, ext.MaxX, ext.MinY, ext.MaxY) Then
            Dim rcRange = _raster.RowColRange(ext.MinX, ext.MaxX, ext.MinY, ext.MaxY, False)
            'these next 4 lines solve when the polygon goes beyond the raster bounds
            Dim minRow = Math.Max(rcRange.MinRow, 0)
            Dim maxRow = Math.Min(rcRange.MaxRow, Raster.Rows - 1)
            Dim minCol = Math.Max(rcRange.MinCol, 0)
            Dim maxcol = Math.Min(rcRange.MaxCol, Raster.Cols - 1)
            For r = minRow To maxRow
                For c = minCol To maxcol   'this loops over potential bins, first we need to find bins completely inside pgon
                    Dim cellEXT = _raster.CellExtent(r, c)  'now get the bin extent from raster
                    If pgon.Contains(cellEXT) Then
                        completelyCoveredBins.Add(_raster.CellIndex(r, c)) 'if totally inside pgon, add index to coverage list
                    Else
                        If pgon.AreaIntersects(cellEXT) Then partiallyCoveredBins.Add(_raster.CellIndex(r, c)) 'if only partially insde pgon, add index to partial coverage list
                    End If
                Next

            Next

        End If

    End Sub

    ''' <summary>
    ''' Indexes the polygon's segments by segment number on a temporary index with the same grid.
    ''' Any cell an edge passes through is partial. An empty cell is complete when its centre falls
    ''' inside the polygon's triangulation, and partial when a positive buffer brings an edge within
    ''' CellSize / 2 + buffer of its centre. Example: cell size 10 and buffer 5 searches a square of
    ''' half-width 10 around the centre.
    ''' </summary>
    Public Sub GetBinRangeBuffered(ByVal pgon As Polygon, buffer As Double, ByRef completelyCoveredBins As List(Of Integer), ByRef partiallyCoveredBins As List(Of Integer))
        completelyCoveredBins = New List(Of Integer)
        partiallyCoveredBins = New List(Of Integer)
        Dim ext = pgon.ComputeExtent
        ext = ext.Extend(buffer)     'we want to know which bins are partially covered within a buffer around the polygon
        ' Classification covers the whole grid, not just the extent.
        If _raster.Overlaps(ext.MinX, ext.MaxX, ext.MinY, ext.MaxY) Then
            Dim sic As New SpatialIndex(Of Integer)(Raster)
            For s = 0 To pgon.SegmentCount - 1
                sic.Add(pgon.Segment(s), s)
            Next
            Dim tin = PolygonFeatureLayer.ComputeDevelopmentTIN(pgon)
            For i = 0 To sic.Bins.Count - 1
                If sic.Bins(i).Count > 0 Then
                    partiallyCoveredBins.Add(i)  'any bin with segments are automatically considerd partially covered
                Else
                    Dim cellCenter = sic.Raster.CellCenter(i)
                    If tin.ContainsPoint(cellCenter) Then
                        completelyCoveredBins.Add(i)  'bin is empty, so if it is contained in polygon, add it as completely covered
                    ElseIf buffer > 0 AndAlso sic.GetElements(cellCenter.X, cellCenter.Y, sic.Raster.CellSize / 2 + buffer, False).Count > 0 Then
                        partiallyCoveredBins.Add(i)  'outside the polygon but within the buffer of an edge
                    End If
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Takes the extent's bounds and hands them to the bounding-box overload below.
    ''' </summary>
    Public Function GetElements(ByVal extent As IExtent, Optional ensureDistinct As Boolean = True) As List(Of T)
        Return GetElements(extent.MinX, extent.MaxX, extent.MinY, extent.MaxY, ensureDistinct)
    End Function

    ''' <summary>
    ''' Gets all elements around a specific bounding box.
    ''' </summary>
    Public Function GetElements(ByVal minX As Double, ByVal maxX As Double, ByVal minY As Double, ByVal maxY As Double, Optional ensureDistinct As Boolean = True) As List(Of T)

        Dim uniqueList As New List(Of T)

        ' Returns an empty list when the box misses the grid, before any row/column range is
        ' computed.
        If Not _raster.Overlaps(minX, maxX, minY, maxY) Then Return uniqueList

        Dim rcRange = _raster.RowColRange(minX, maxX, minY, maxY, True)
        AddRange(rcRange, uniqueList)
        If ensureDistinct Then Return uniqueList.Distinct.ToList
        Return uniqueList
    End Function

    ''' <summary>
    ''' Appends every key of each cell in the range, keeping repeats; callers decide whether to
    ''' deduplicate.
    ''' </summary>
    Private Sub AddRange(range As RowColRangeM, segmentList As List(Of T))
        For row = range.MinRow To range.MaxRow
            For col = range.MinCol To range.MaxCol
                Dim idx As Integer = _raster.CellIndex(row, col)
                segmentList.AddRange(_bins(idx))
            Next
        Next
    End Sub

#End Region

    ''' <summary>
    ''' List.Remove takes out only the first matching entry in that one cell.
    ''' </summary>
    Public Sub Delete(ByVal pt As PointM, key As T)
        _bins(_raster.CellIndex(pt)).Remove(key)
    End Sub

    ''' <summary>
    ''' Finds the cells through the same clip and rasterize path that Add(segment) uses, then
    ''' removes one occurrence of the key from each.
    ''' </summary>
    Public Sub Delete(ByVal seg As SegmentM, key As T)
        Dim indices As List(Of Integer) = Nothing
        GetElementsAndBinRange(seg, indices)
        For i = 0 To indices.Count - 1
            _bins(indices(i)).Remove(key)
        Next
    End Sub

    Public Function TryMoveWithResize(ByVal prevPt As PointM, ByVal newPt As PointM, ByVal key As T) As Boolean
        ' The resize is tried before the key is removed. If the resize fails, the key stays in the
        ' index and False is returned.
        If Not Resize(newPt.X, newPt.Y) Then Return False
        _bins(_raster.CellIndex(prevPt)).Remove(key)
        ' The resize just above means the previous point's cell index is computed on the current
        ' grid. TryAddWithResize then finds the point already inside, so it only adds.
        Return TryAddWithResize(newPt, key)
    End Function

    ''' <summary>
    ''' Replaces each stored entry in place. A key held in several bins, or several times in one
    ''' bin, is transformed once per entry.
    ''' </summary>
    Public Sub ModifyKeys(ByVal modification As Func(Of T, T))
        For Each bin As List(Of T) In Bins
            For b = 0 To bin.Count - 1
                bin(b) = modification.Invoke(bin(b))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes the key count of each bin as 32-bit integers in the machine's byte order, one grid
    ''' row at a time, then a header for the grid.
    ''' </summary>
    Public Sub WriteRaster(ByVal bilFilename As String)
        'Fill the indices for raster.
        Dim index As Integer
        Using fs As New System.IO.FileStream(bilFilename, System.IO.FileMode.Create)
            Dim tempVals(_raster.Cols - 1) As Integer
            Dim tempBytes(_raster.Cols * 4 - 1) As Byte
            For r = 0 To _raster.Rows - 1
                For i = 0 To _raster.Cols - 1
                    ' index runs over the bins in storage order, so file row r holds bins r * Cols
                    ' through r * Cols + Cols - 1.
                    tempVals(i) = _bins(index).Count
                    index += 1
                Next
                System.Buffer.BlockCopy(tempVals, 0, tempBytes, 0, tempBytes.Count)
                fs.Write(tempBytes, 0, tempBytes.Count)
            Next
        End Using
        _raster.WriteIntegerHeaderfile(bilFilename, 0)
    End Sub

End Class
