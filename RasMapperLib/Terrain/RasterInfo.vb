Imports System.Runtime.CompilerServices
Imports System.Runtime.Intrinsics
Imports System.Text
Imports H5Assist.VB
Imports H5Assist.Caching.VB
Imports TiffAssist
Imports System.IO
Imports RasMapperLib.Utilities
Imports System.Threading.Tasks
Imports System.Diagnostics
Imports Geospatial.Grid
Imports Geospatial.Terrain
Imports Geospatial.Vectors
Imports Geospatial.GDALAssist
Imports Geospatial.Terrain.TerrainLevelDataType
Imports System.Runtime.InteropServices

Namespace Terrain
''' <summary>
''' Places a point along a set of polylines: which polyline, which segment, and the station where
''' that segment starts.
''' </summary>
Public Structure PolylineSegmentStartStation
    Public PolylineIndex As Integer
    Public SegmentIndex As Integer
    Public SegmentStartingStation As Double
    Public Sub New(p As Integer, s As Integer, segStartStation As Double)
        PolylineIndex = p
        SegmentIndex = s
        SegmentStartingStation = segStartStation
    End Sub
End Structure

''' <summary>
''' Metadata for one terrain raster listed under /Terrain in an HDF file, plus the tile geometry for
''' each level, read from its TIFF.
''' </summary>
Public Class RasterFileInfo
    ''' <summary>
    ''' full path to the file.
    ''' </summary>
    Public Filename As String = ""
    ''' <summary>
    ''' File name without extension (no path).
    ''' </summary>
    Public BaseName As String = ""
    ''' <summary>
    ''' String representation of the file's last-write timestamp.
    ''' </summary>
    ''' <remarks>Use the String rather than the DateTime because the String
    ''' is just what's in the HDF-file, so the String can be used to ensure
    ''' that the HDF file has not changed from the original RAS Mapper function. 
    ''' This string should not be DateTime.parsed as the DateTime will be 
    ''' converted to local time and the exact string we want will be lost.
    ''' </remarks>
    Public FileLastWrite As String = ""
    Public Groupname As String = ""
    Public Priority As Integer = -1
    ''' <summary>
    ''' Number of columns of data across the entire raster at most detailed level. e.g. would be
    ''' 1024 if the most detailed level has 1024 x 1024 cells.
    ''' </summary>
    Public Cols As Integer
    ''' <summary>
    ''' The number of rows of data across the entire raster at most detailed level. e.g. would be
    ''' 1024 if the most detailed level has 1024 x 1024 cells.
    ''' </summary>
    Public Rows As Integer
    ''' <summary>
    ''' Extent of the entire raster dataset.
    ''' </summary>
    ''' <remarks>Extent of data contained in a tile is one cell bigger than the tile.
    ''' The extent here is the extent of all data in file which is one cell bigger than the
    ''' cell centers of the most detailed cell values.</remarks>
    Public Extent As Extent = Nothing
    ''' <summary>
    ''' Rounding directions to get the value that is stored in the tiles could be "Down",
    ''' "Up" or "Near". These rounding directions get applied to the most detailed level
    ''' and then averaged (not rounded) to get the less detailed cells.
    ''' </summary>
    Public Rounding As String = Nothing
    ''' <summary>
    ''' Number of levels of cells in this terrain. The first level is the most detailed,
    ''' and every other level has cells twice as big down to the last level which is a single
    ''' cell that contains the entire terrain.
    ''' </summary>
    Public Levels As Integer
    ''' <summary>
    ''' Parallel to the level array, there is a bit array for every tile that will set
    ''' the bit to 1 if that tile has any data and 0 if every cell in that vtile is no-data.
    ''' The 1 bit would have to be toggled by operations that change the values of one or more
    ''' cells in a tile.
    ''' </summary>
    ''' <remarks>This information serves two purposes: 1) If we want to do triangulation on a region near the
    ''' edge of a terrrain, we could find triangles that have some data in the cell but only
    ''' create them if the tile they lie inside has some data. Otherwise, the area with no-data
    ''' will be left as a hole. 2) If we want an image of our terrain, we can quickly only compute blocks
    ''' that will contain some data and others can just be filled with a no-data color (in the case where
    ''' we want to see transparent or not see NAN values).</remarks>

    Public TileHasAnyData As BitArray()

    ''' <summary>
    ''' Cell size of the tile for each level.
    ''' </summary>
    Public CellSize As Double() = Nothing
    ''' <summary>
    ''' TileSize for each level
    ''' </summary>
    Public TileSize As Integer() = Nothing
    ''' <summary>
    ''' These rasters represent the tile grids for each level.
    ''' </summary>
    Public TileRasters As RasterM() = Nothing
    ''' <summary>
    ''' These rasters represent tile-rendering-block grids for each level.
    ''' </summary>
    Public RenderBlockTiles As RasterM() = Nothing


    ''' <summary>
    ''' If the TIFF named by the "File" attribute is missing, only the names, last-write and
    ''' priority are set. Levels stays 0 and the per-level arrays stay Nothing.
    ''' </summary>
    Public Sub New(hr As H5Reader, directory As String, baseTerrain As String, groupname As String)
        Me.Groupname = $"/Terrain/{groupname}"
        Dim shortfilename As String = ""
        hr.ReadAttributeScalar(Of String)(Me.Groupname, "File", shortfilename)
        Me.Filename = $"{directory}{System.IO.Path.DirectorySeparatorChar}{shortfilename}"

        Me.BaseName = groupname
        hr.ReadAttributeScalar(Of String)(Me.Groupname, "File Last-Write", FileLastWrite)
        ' Priority is optional and keeps -1 when the attribute is absent.
        If (hr.ExistsAsAttribute(Me.Groupname, "Priority")) Then hr.ReadAttributeScalar(Of Integer)(Me.Groupname, "Priority", Priority)
        If IO.File.Exists(Me.Filename) Then
            Dim fullExtent = GDALRaster.GetFullNativeExtents(Me.Filename)
            Extent = Converter.Convert(fullExtent)
            Using reader As New FloatTiffReader(Me.Filename)
                Me.Cols = reader.GetImageWidth(0)
                Me.Rows = reader.GetImageHeight(0)
                Dim meta = reader.GetTiffMetadata(0)
                Me.Rounding = TiffBase.GetDescription(meta.Rounding)
                Me.Levels = reader.GetNumDirectories
                Dim deltaX = Extent.DeltaX
                Dim deltaY As Double = Extent.DeltaY
                ReDim Me.CellSize(Me.Levels - 1)
                ReDim Me.TileSize(Me.Levels - 1)
                ReDim Me.TileRasters(Me.Levels - 1)
                ReDim Me.RenderBlockTiles(Me.Levels - 1)
                Dim cs_h, cs_v, cSize As Double
                For i As Integer = 0 To Me.Levels - 1
                    If (i = 0) Then
                        ' Level 0 cell size is the larger of the horizontal and vertical spacing.
                        ' For example, an extent of 1000 by 600 over 2000 by 1000 pixels gives
                        ' Max(0.5, 0.6) = 0.6.
                        cs_h = deltaX / reader.GetImageWidth(i)
                        cs_v = deltaY / reader.GetImageHeight(i)
                        cSize = Math.Max(cs_h, cs_v)
                    Else
                        ' Each coarser level doubles the cell size, so level 3 of a 0.5 raster is
                        ' 4.
                        cSize *= 2
                    End If
                    Me.CellSize(i) = cSize
                    Dim ntw = reader.GetNumTilesWide(i)
                    Dim nth = reader.GetNumTilesTall(i)
                    Me.TileSize(i) = reader.GetTileWidth(i)
                    Dim tileWidth As Double = Me.TileSize(i) * cSize
                    Dim ulx = fullExtent.UpperLeft.X
                    Dim uly = fullExtent.UpperLeft.Y
                    ' The tile grid starts at the upper-left corner of the full extent, and each
                    ' tile spans TileSize cells. The grid spans ntw * tileWidth, which can be
                    ' larger than Extent.
                    Me.TileRasters(i) = New RasterM(nth, ntw, ulx + (ntw * tileWidth), ulx, uly, uly - (nth * tileWidth))
                    ' The render-block grid is shifted half a cell right and down, so its corners
                    ' sit on cell centres. With cell size 2 the origin moves by +1 in x and -1 in
                    ' y. ulx and uly are reread each level, so the shift does not accumulate.
                    ulx += cSize * 0.5
                    uly -= cSize * 0.5
                    Me.RenderBlockTiles(i) = New RasterM(nth, ntw, ulx + (ntw * tileWidth), ulx, uly, uly - (nth * tileWidth))
                Next
                ' Must run after Levels is set, because it reads one min/max dataset per level.
                SetAllRasterNoData(hr)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Returns the finest level whose cells are not finer than requested. With sizes 0.5, 1, 2 and
    ''' 4, a request of 1.5 gives level 2. A request above every size gives the coarsest level.
    ''' </summary>
    Public Function ComputeLevel(desiredCellSize As Double) As Integer
        ' Finds the level that has a cell size bigger or equal to desiredCellSize. Most closely matches the desired cell size.
        For level As Integer = 0 To Me.Levels - 1
            If (Me.CellSize(level) >= desiredCellSize) Then Return level
        Next
        Return Me.CellSize.Count - 1
    End Function

    Private Sub SetAllRasterNoData(hr As H5Reader)
        ReDim TileHasAnyData(Me.Levels - 1)
        Dim MinMax(0, 0) As Single ' level 0 has the same number of tiles as the image has pixels!
        For level As Integer = 0 To Me.Levels - 1
            hr.ReadDataset(Geospatial.Terrain.Terrain.GetMinMaxName(Me.Filename, level), MinMax)
            ' One bit for each row of this level's min/max dataset.
            TileHasAnyData(level) = New BitArray(MinMax.GetLength(0))
            'TileHasData must be set to False for tile if the only data associated with the loaded tile is NoData at level 0.
            For i As Integer = 0 To MinMax.GetLength(0) - 1
                ' A value of 1 in the third column marks the tile as all no-data. Any other value
                ' counts as having data.
                If (MinMax(i, 2) = 1) Then
                    TileHasAnyData(level).Item(i) = False
                Else
                    TileHasAnyData(level).Item(i) = True
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Both indexes are built from the level 0 grids only.
    ''' </summary>
    Public Function CreateTileSpatialIndex() As SpatialIndex(Of Integer)
        Return New SpatialIndex(Of Integer)(Me.TileRasters(0))
    End Function
    Public Function CreateRenderBlockSpatialIndex() As SpatialIndex(Of Integer)
        Return New SpatialIndex(Of Integer)(Me.RenderBlockTiles(0))
    End Function
End Class


''' <summary>
''' Holds the four corner values of one render block and interpolates inside it on four triangles
''' that meet at the centre.
''' </summary>
Public Class RenderBlock
    Private _tile As RasterM ' tile that describes the raster we are working with.
    Private _tileValues() As Single ' floats that were read from the file for one tile
    Private _perimeterValues() As Single ' perimeter values associated with this tile
    Private _mask() As Byte ' Mask that will flag each pixel that is rendered. 1 means render, 2, 4, 8 and 16 flag the edges that get stitched.
    Private _stitches As List(Of SegmentM)
    Private _maxRow As Integer
    Private _maxCol As Integer
    Private _a As Single
    Private _b As Single
    Private _c As Single
    Private _d As Single
    Private _e2 As Single
    Public ReadOnly Property Stitches As List(Of SegmentM)
        Get
            Return _stitches
        End Get
    End Property
    ''' <summary>
    ''' Sets some info that is used to get the 5 points that get created. 
    ''' </summary>
    Public Sub SetTile(tile As RasterM, tileValues() As Single, perimeterValues() As Single, mask() As Byte, stitches As List(Of SegmentM))
        _tile = tile
        _tileValues = tileValues
        _perimeterValues = perimeterValues
        _mask = mask
        _stitches = stitches
        _maxRow = (tile.Rows - 1)
        _maxCol = (tile.Cols - 1)
    End Sub

    ''' <summary>
    ''' The rbRen and rbcol are indexes within the tile.
    ''' </summary>
    Public Function SetRowCol(rbRow As Integer, rbCol As Integer) As Boolean
        ' Row-major index within the tile.
        Dim tileRenderBlockIdx As Integer = rbCol + rbRow * _tile.Cols

        Dim maskedValue As Byte = _mask(tileRenderBlockIdx)
        ' Without bit 1 the block is not rendered. False is returned, and the corner values from
        ' the previous block are left in place.
        If ((maskedValue And 1) <> 0) Then
            _a = _tileValues(tileRenderBlockIdx)
            ' Corners are A upper-left, B upper-right, C lower-right and D lower-left. On the last
            ' column or row, the neighbours outside the tile come from the perimeter values.
            If rbCol = _maxCol Then
                If rbRow = _maxRow Then
                    _b = _perimeterValues(rbRow)
                    _c = _perimeterValues(rbCol + _tile.Cols + 1)
                    _d = _perimeterValues(rbCol + _tile.Cols)
                Else
                    _b = _perimeterValues(rbRow)
                    _c = _perimeterValues(rbRow + 1)
                    _d = _tileValues(tileRenderBlockIdx + _tile.Cols)
                End If
            Else
                If rbRow = _maxRow Then
                    _b = _tileValues(tileRenderBlockIdx + 1)
                    _c = _perimeterValues(rbCol + _tile.Rows + 1)
                    _d = _perimeterValues(rbCol + _tile.Rows)
                Else
                    _b = _tileValues(tileRenderBlockIdx + 1)
                    _c = _tileValues(tileRenderBlockIdx + _tile.Cols + 1)
                    _d = _tileValues(tileRenderBlockIdx + _tile.Cols)
                End If
            End If
            ' _e2 holds half the corner sum, which is twice the centre average. Corners 10, 12, 14
            ' and 16 give _e2 = 26 and a centre of 13.
            _e2 = CSng((_a + _b + _c + _d) * 0.5)
            ' Create the stitching triangles... These would probably be created one row or one column behind this location
            If (_stitches IsNot Nothing) Then
                Dim nEdges As Integer = 0
                If (maskedValue And 8) <> 0 Then nEdges += 1
                If (maskedValue And 16) <> 0 Then nEdges += 1
                If (maskedValue And 4) <> 0 Then nEdges += 1
                If (maskedValue And 2) <> 0 Then nEdges += 1
                ' edges is 1 when this block has more than one flagged edge, otherwise 0. The same
                ' value goes on every segment of the block.
                If nEdges > 0 Then
                    Dim edges As Integer
                    If nEdges > 1 Then
                        edges = 1
                    Else
                        edges = 0
                    End If
                    ' Bit 8 is the left edge D to A, 16 the top A to B, 4 the right B to C, and 2
                    ' the bottom C to D.
                    If (maskedValue And 8) <> 0 Then
                        _stitches.Add(New SegmentM(PointD(rbRow, rbCol), PointA(rbRow, rbCol), edges))
                    End If
                    If (maskedValue And 16) <> 0 Then
                        _stitches.Add(New SegmentM(PointA(rbRow, rbCol), PointB(rbRow, rbCol), edges))
                    End If
                    If (maskedValue And 4) <> 0 Then
                        _stitches.Add(New SegmentM(PointB(rbRow, rbCol), PointC(rbRow, rbCol), edges))
                    End If
                    If (maskedValue And 2) <> 0 Then
                        _stitches.Add(New SegmentM(PointC(rbRow, rbCol), PointD(rbRow, rbCol), edges))
                    End If
                End If
            End If
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' xfrac runs 0 to 1 from A toward B, and yfrac runs 0 to 1 from A toward D. The diagonals
    ''' split the block into top, right, bottom and left triangles. Each is a plane through two
    ''' corners and the centre value _e2 / 2, so on a diagonal both neighbouring triangles agree. At
    ''' 0.5, 0.5 with corners 10, 12, 14 and 16 the result is 13.
    ''' </summary>
    Public Function Interpolate(xfrac As Single, yfrac As Single) As Single
        Dim yLessX As Single = 1 - yfrac
        If xfrac > yfrac Then
            If xfrac < yLessX Then
                Dim bLessA As Single = _b - _a
                Dim tmp As Single = _e2 - (_a + _b)
                Return _a + bLessA * xfrac + tmp * yfrac
            Else
                Dim tmp As Single = _e2 - (_b + _c)
                Dim cLessB As Single = _c - _b
                Return _b + tmp * (1 - xfrac) + cLessB * yfrac
            End If
        Else
            If xfrac > (yLessX) Then
                Dim cLessD As Single = _c - _d
                Dim tmp As Single = _e2 - (_c + _d)
                Return _d + cLessD * xfrac + tmp * yLessX
            Else
                Dim tmp As Single = _e2 - (_d + _a)
                Dim dLessA As Single = _d - _a
                Return _a + tmp * xfrac + dLessA * yfrac
            End If
        End If
    End Function

    ''' <summary>
    ''' Z comes from the last SetRowCol call, so call that for the same row and column first. M
    ''' carries the cell size.
    ''' </summary>
    Public Function PointA(rbrow As Integer, rbcol As Integer) As PointM
        PointA.X = _tile.CellMinX(rbcol)
        PointA.Y = _tile.CellMaxY(rbrow)
        PointA.Z = _a
        PointA.M = _tile.CellSize
    End Function
    Public Function PointB(rbrow As Integer, rbcol As Integer) As PointM
        PointB.X = _tile.CellMaxX(rbcol)
        PointB.Y = _tile.CellMaxY(rbrow)
        PointB.Z = _b
        PointB.M = _tile.CellSize
    End Function
    Public Function PointC(rbrow As Integer, rbcol As Integer) As PointM
        PointC.X = _tile.CellMaxX(rbcol)
        PointC.Y = _tile.CellMinY(rbrow)
        PointC.Z = _c
        PointC.M = _tile.CellSize
    End Function
    Public Function PointD(rbrow As Integer, rbcol As Integer) As PointM
        PointD.X = _tile.CellMinX(rbcol)
        PointD.Y = _tile.CellMinY(rbrow)
        PointD.Z = _d
        PointD.M = _tile.CellSize
    End Function
    ''' <summary>
    ''' Halving _e2 gives the average of the four corners.
    ''' </summary>
    Public Function PointE(rbrow As Integer, rbcol As Integer) As PointM
        PointE.X = _tile.CellCenterX(rbcol)
        PointE.Y = _tile.CellCenterY(rbrow)
        PointE.Z = _e2 * 0.5
        PointE.M = _tile.CellSize
    End Function
End Class
''' <summary>
''' Supplies stitch segments either from an in-memory list or from an HDF dataset read one row at a
''' time. The list is used whenever it is not Nothing.
''' </summary>
Public Class StitchCache
    Private _rowCache As H5RowCache(Of Double)
    Private _nRows As Integer
    Private _dsetIdx As Integer
    Dim _stitches As List(Of SegmentM)
    ''' <summary>
    ''' Each dataset row is x0, y0, z0, x1, y1, z1, size, and size becomes M on both ends. Count is
    ''' the dataset's first dimension.
    ''' </summary>
    Public Sub New(filename As String, stitchDataset As String)
        _rowCache = New H5RowCache(Of Double)(filename)
        _rowCache.EnsureDataset(stitchDataset, False)
        _dsetIdx = _rowCache.GetIndex(stitchDataset)
        _nRows = CInt(_rowCache.DatasetDimensions(_dsetIdx)(0))
    End Sub
    Public Sub New(stitches As List(Of SegmentM))
        _stitches = stitches
        ' A Nothing list gives Count 0, so Stitches yields nothing.
        If _stitches Is Nothing Then
            _nRows = 0
        Else
            _nRows = _stitches.Count
        End If
    End Sub
    Public ReadOnly Property Count As Integer
        Get
            Return _nRows
        End Get
    End Property
    Public Iterator Function Stitches() As IEnumerable(Of SegmentM)
        If _stitches IsNot Nothing Then
            For Each stitch In _stitches
                Yield stitch
            Next
        Else
            For rowIdx = 0 To _nRows - 1
                ' Rows are read as the enumeration advances, so the file must stay readable while
                ' iterating.
                Dim rowdata = _rowCache.Item(_dsetIdx, rowIdx)
                Dim x0 = rowdata(0)
                Dim y0 = rowdata(1)
                Dim z0 = rowdata(2)
                Dim x1 = rowdata(3)
                Dim y1 = rowdata(4)
                Dim z1 = rowdata(5)
                Dim size = rowdata(6)
                Yield New SegmentM(New PointM(x0, y0, z0, size), New PointM(x1, y1, z1, size))
            Next
        End If
    End Function
End Class
Public Class TileColumn
    Public Index As Integer
    Public RenderBlockColumns As New List(Of RenderBlockColumn)
    Public Sub New(index As Integer)
        Me.Index = index
    End Sub
End Class
Public Class RenderBlockColumn
    Public index As Integer
    Public RasterColumns As New List(Of RasterColumn)
    Public Sub New(index As Integer)
        Me.index = index
    End Sub
End Class
Public Structure RasterColumn
    Public Index As Integer
    Public Fraction As Single
    Public Sub New(index As Integer, fraction As Single)
        Me.Index = index
        Me.Fraction = fraction
    End Sub
End Structure
Public Class TileRow
    Public Index As Integer
    Public RenderBlockRows As New List(Of RenderBlockRow)
    Public Sub New(index As Integer)
        Me.Index = index
    End Sub
End Class
Public Class RenderBlockRow
    Public index As Integer
    Public RasterRows As New List(Of RasterRow)
    Public Sub New(index As Integer)
        Me.index = index
    End Sub
End Class
Public Structure RasterRow
    Public Index As Integer
    Public Fraction As Single
    Public Sub New(index As Integer, fraction As Single)
        Me.Index = index
        Me.Fraction = fraction
    End Sub
End Structure

Public Class TileData
    ''' <summary>
    ''' Data describing one tile.
    ''' </summary>
    Public tileValues() As Single = Nothing
    ''' <summary>
    ''' One row and column bigger than the tile that allows blocks that touch the edge of the tile to have guide points so that they can be rendered smoothly.
    ''' </summary>
    Public perimeterValues() As Single = Nothing
    Public mask() As Byte = Nothing
    ''' <summary>
    ''' The last time this was used. Useful in finding those that haven't been used in a while to get rid of them if we need to cache room for tiles that are now needed.
    ''' </summary>
    Public TimeLastUsed As Long
End Class
''' <summary>
''' Key for tile caches, made from file, level and tile index.
''' </summary>
<DebuggerDisplay("{FileWithoutPath} : {Level} : {TileIdx}")>
Public Class TileDescriptor
    Public ReadOnly Property Filename As String
    Public ReadOnly Property Level As String
    Public ReadOnly Property TileIdx As String
    Public ReadOnly Property FileWithoutPath As String
        Get
            Return System.IO.Path.GetFileNameWithoutExtension(Filename)
        End Get
    End Property
    Public Sub New(filename As String, level As Integer, tileidx As Integer)
        Me.Filename = filename
        ' Level and tile index are stored as text, so equality and hashing compare strings.
        ' Filename comparison is case-sensitive.
        Me.Level = CStr(level)
        Me.TileIdx = CStr(tileidx)
    End Sub
    Public Overrides Function GetHashCode() As Integer
        ' The combination is done in Long so the multiplications cannot overflow, then masked to a
        ' non-negative Integer. A Nothing filename throws.
        Return CInt(((((17L * 23L + Me.Filename.GetHashCode()) * 23L + Me.Level.GetHashCode()) * 23L) + Me.TileIdx.GetHashCode()) And Int32.MaxValue)
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Types must match exactly, so a subclass instance never equals a base instance.
        If (obj Is Nothing OrElse Not Me.GetType() Is obj.GetType()) Then Return False
        Dim otd As TileDescriptor = CType(obj, TileDescriptor)
        Return (otd.Filename = Me.Filename AndAlso otd.Level = Me.Level AndAlso otd.TileIdx = Me.TileIdx)
    End Function

End Class


End Namespace
