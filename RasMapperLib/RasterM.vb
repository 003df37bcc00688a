' Describes a north-up grid of square cells laid over a rectangular map extent, and converts
' between map coordinates, row/column pairs and row-major cell indices. Rows count down from the
' top edge (MaxY) and columns count right from MinX, so a cell's index is col + row * Cols.
' Overlap tests, containment tests, cell edges and centers, row/column ranges and segment
' traversal all derive from the four extent fields and the cell size, which the constructors and
' Assign overloads set together. The weighting helpers return cell indices with weights into value
' arrays laid out in that order, and the writers export such arrays as world, header and raw float
' files.
Imports System.IO
Imports Geospatial
Imports Geospatial.GDALAssist

Public Class RasterM
    Implements IExtent

    ''' <summary>
    ''' Row and column counts. Each constructor sets them, and their product is the length expected
    ''' of any per-cell value array.
    ''' </summary>
    Protected _rows As Integer
    Protected _cols As Integer
    ''' <summary>
    ''' Highest valid flattened index, rows * cols - 1. AddCell and EnsureBufferSize depend on it,
    ''' and only the Assign overloads set it.
    ''' </summary>
    Protected _maxCell As Integer

    ''' <summary>
    ''' Extent edges in map units. The rows run downward from _maxY and the columns run rightward
    ''' from _minX.
    ''' </summary>
    Protected _maxX As Double
    Protected _minX As Double
    Protected _maxY As Double
    Protected _minY As Double
    ''' <summary>
    ''' Side length of one square cell. Every Row, Col and Cell* conversion divides by it or
    ''' multiplies by it.
    ''' </summary>
    Protected _cellSize As Double

    Public Sub New()
        'A dummy raster with innvalid MinX and MinY values.
        Assign(-1, -1, Double.MinValue, Double.MaxValue, Double.MinValue, Double.MaxValue)
    End Sub

    Public Sub New(rows As Integer, cols As Integer, ext As Extent)
        Assign(rows, cols, ext)
    End Sub

    Public Sub New(rows As Integer, cols As Integer, maxX As Double, minX As Double, maxY As Double, minY As Double)
        Assign(rows, cols, maxX, minX, maxY, minY)
    End Sub

    Public Sub New(raster As RasterM)
        Assign(raster)
    End Sub

    Public Sub New(gdr As GDALRaster)
        ' The row count comes from the pixel height and the column count from the pixel width, so
        ' the grid stays row-major.
        Dim rows As Integer = gdr.PixelsTall 'For now - don't deal with anything but RowMajor (And notice the inversion because
        Dim cols As Integer = gdr.PixelsWide

        Dim gdrNativeExtent = gdr.GetFullNativeExtents()
        ' The native extent is converted to an Extent, and the 6-argument Assign then derives the
        ' cell size from it.
        Dim ext As Extent = Utilities.Converter.Convert(gdrNativeExtent)

        Assign(rows, cols, ext)
    End Sub

    Friend Sub New(corners As Geospatial.Vectors.Extent, rows As Integer, cols As Integer)
        ' The cell size is taken from the width alone (Width / cols), and the bottom edge is then
        ' placed rows cells below Top. That bottom edge matches corners.Bottom only when the cells
        ' come out square.
        Me.New(New PointM(corners.Left, corners.Top), rows, cols, corners.Width / cols)
    End Sub

    ''' <summary>
    ''' Builds the grid from its upper-left corner. The right and bottom edges are derived from the
    ''' counts and the cell size rather than being passed in.
    ''' </summary>
    Public Sub New(upperLeft As PointM, rows As Integer, cols As Integer, cellSize As Double)
        _minX = upperLeft.X
        _maxY = upperLeft.Y
        _rows = rows
        _cols = cols
        _cellSize = cellSize

        _maxX = _minX + _cols * _cellSize
        _minY = _maxY - _rows * _cellSize
    End Sub

    ''' <summary>
    ''' Passes the extent's edges through in maxX, minX, maxY, minY order, so the cell size is
    ''' derived by the 6-argument overload.
    ''' </summary>
    Public Sub Assign(rows As Integer, cols As Integer, extent As Extent)
        Assign(rows, cols, extent.MaxX, extent.MinX, extent.MaxY, extent.MinY)
    End Sub

    Public Sub Assign(raster As RasterM)
        ' Uses the 7-argument overload so that a copy keeps the source's exact cell size instead
        ' of re-deriving it from the extent.
        Assign(raster.Rows, raster.Cols, raster.MaxX, raster.MinX, raster.MaxY, raster.MinY, raster.CellSize)
    End Sub

    Public Sub Assign(rows As Integer, cols As Integer, maxX As Double, minX As Double, maxY As Double, minY As Double)
        _rows = rows
        _cols = cols
        _maxX = maxX
        _minX = minX
        _maxY = maxY
        _minY = minY
        ' The cell size is the larger of the per-column width and the per-row height, so it fills
        ' the extent in the tighter direction. For example, 4 rows by 5 columns over a 100 by 100
        ' extent gives max(20, 25) = 25, so CellMaxX(4) reaches MinX + 125, past MaxX.
        _cellSize = Math.Max((_maxX - _minX) / _cols, (_maxY - _minY) / _rows)
        ' Kept alongside the counts so that AddCell can range-check flattened indices without
        ' multiplying each time.
        _maxCell = _rows * _cols - 1
    End Sub

    Public Sub Assign(rows As Integer, cols As Integer, maxX As Double, minX As Double, maxY As Double, minY As Double, cellSize As Double)
        _rows = rows
        _cols = cols
        _maxX = maxX
        _minX = minX
        _maxY = maxY
        _minY = minY
        ' The cell size is taken as given and is not checked against the extent.
        _cellSize = cellSize
        _maxCell = _rows * _cols - 1
    End Sub

    Public ReadOnly Property Rows As Integer
        Get
            Return _rows
        End Get
    End Property

    Public ReadOnly Property Cols As Integer
        Get
            Return _cols
        End Get
    End Property

    ''' <summary>
    ''' Multiplied on each call, so it always follows the current counts.
    ''' </summary>
    Public ReadOnly Property CellCount As Integer
        Get
            Return _rows * _cols
        End Get
    End Property
    Public ReadOnly Property Area As Double
        Get
            ' Uses the stored extent, which can differ from CellCount * CellArea when the cells do
            ' not fit the extent exactly.
            Return Width * Height
        End Get
    End Property

    Public Enum InterpolationMode
        Nearest
        Linear
        Smooth
    End Enum

    ''' <summary>
    ''' Pairs cell indices with interpolation weights. The two arrays are kept parallel, with the
    ''' same length and the same position for each cell.
    ''' </summary>
    Public Structure InterpolationData
        Public Index() As Integer
        Public Weight() As Single

        Public Sub New(idx() As Integer, wts() As Single)
            Index = idx
            Weight = wts
        End Sub

        ''' <summary>
        ''' Builds the one-cell form: one index with one weight, as the Nearest mode uses.
        ''' </summary>
        Public Sub New(idx As Integer, wt As Single)
            ReDim Index(0)
            ReDim Weight(0)
            Index(0) = idx
            Weight(0) = wt
        End Sub

        ''' <summary>
        ''' Grows both arrays by one element and writes the new pair at the end. This copies the
        ''' arrays on every call, and it assumes that Weight is unset whenever Index is unset.
        ''' </summary>
        Public Sub AddPoint(idx As Integer, wt As Single)
            If Index Is Nothing Then
                ReDim Index(0)
                ReDim Weight(0)
            Else
                ReDim Preserve Index(Index.Count)
                ReDim Preserve Weight(Weight.Count)
            End If

            Index(Index.Count - 1) = idx
            Weight(Weight.Count - 1) = wt
        End Sub

        ''' <summary>
        ''' Scales the weights so that they sum to 1, for example 2, 1, 1 becomes 0.5, 0.25, 0.25.
        ''' The sum has to be nonzero.
        ''' </summary>
        Public Sub Normalize()
            Dim sum As Single = 0

            For n As Integer = 0 To Weight.Count - 1
                sum += Weight(n)
            Next

            For n As Integer = 0 To Weight.Count - 1
                Weight(n) /= sum
            Next
        End Sub

        ''' <summary>
        ''' Returns 0 when no points have been added, so the default structure returned by
        ''' InterpolationWeights reports an empty result.
        ''' </summary>
        Public Function Count() As Integer
            If Index Is Nothing Then Return 0
            If Index Is Nothing Then Return 0

            Return Index.Count
        End Function
    End Structure

    ''' <summary>
    ''' This is the default property, so raster(rowcol) returns whether that cell lies inside the
    ''' grid.
    ''' </summary>
    Default Public ReadOnly Property InRange(rowcol As RowColM) As Boolean
        Get
            Return InRange(rowcol.Row, rowcol.Col)
        End Get
    End Property

    ''' <summary>
    ''' Bounds are zero-based and the upper ends are exclusive: row must be in 0..Rows-1 and col in
    ''' 0..Cols-1.
    ''' </summary>
    Default Public ReadOnly Property InRange(row As Integer, col As Integer) As Boolean
        Get
            If (row >= 0 AndAlso row < _rows AndAlso col >= 0 AndAlso col < _cols) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Row-major flattening with no range check. With 4 columns, row 2, column 1 gives 1 + 2 * 4 =
    ''' 9, and a column of -1 in row 1 gives 3, which is the last cell of row 0. Callers must
    ''' validate with InRange or Contains first.
    ''' </summary>
    Public Function CellIndex(row As Integer, col As Integer) As Integer
        Return col + row * _cols
    End Function

    Public Function CellIndex(rowcol As RowColM) As Integer
        Return CellIndex(rowcol.Row, rowcol.Col)
    End Function

    ''' <summary>
    ''' Maps the point to its containing row and column first. The point overloads below work the
    ''' same way and inherit the same lack of bounds checking.
    ''' </summary>
    Public Function CellIndex(pt As PointM) As Integer
        Return CellIndex(Row(pt.Y), Col(pt.X))
    End Function

    Public Function CellIndex(pt As Point) As Integer
        Return CellIndex(Row(pt.Y), Col(pt.X))
    End Function

    Public Function CellIndex(pt As Point2Double) As Integer
        Return CellIndex(Row(pt.Y), Col(pt.X))
    End Function

    Public Function CellIndex(x As Double, y As Double) As Integer
        Return CellIndex(Row(y), Col(x))
    End Function

    ''' <summary>
    ''' Inverse of CellIndex. With 4 columns, index 9 gives r = floor(9 / 4) = 2 and c = 9 Mod 4 =
    ''' 1. The division here is floating-point, and Math.Floor drops the fraction before the value
    ''' is stored as an Integer.
    ''' </summary>
    Public Sub Cell2DIndex(ByVal idx1D As Integer, ByRef r As Integer, ByRef c As Integer)
        r = Math.Floor(idx1D / Cols)
        c = Math.Floor(idx1D Mod Cols)
    End Sub

    Public Function CellMaxIndex() As Integer
        Return _maxCell
    End Function

    Public ReadOnly Property MaxX As Double Implements IExtent.MaxX
        Get
            Return _maxX
        End Get
    End Property

    Public ReadOnly Property MinX As Double Implements IExtent.MinX
        Get
            Return _minX
        End Get
    End Property

    Public ReadOnly Property MaxY As Double Implements IExtent.MaxY
        Get
            Return _maxY
        End Get
    End Property

    Public ReadOnly Property MinY As Double Implements IExtent.MinY
        Get
            Return _minY
        End Get
    End Property

    Public ReadOnly Property Left As Double
        Get
            Return _minX
        End Get
    End Property

    Public ReadOnly Property Right As Double
        Get
            Return _maxX
        End Get
    End Property

    Public ReadOnly Property Top As Double
        Get
            Return _maxY
        End Get
    End Property

    Public ReadOnly Property Bottom As Double
        Get
            Return _minY
        End Get
    End Property

    Public ReadOnly Property Center As PointM
        Get
            Dim centerX = (MinX + MaxX) / 2.0
            Dim centerY = (MinY + MaxY) / 2.0

            Return New PointM(centerX, centerY)
        End Get
    End Property

    Public ReadOnly Property Height As Double
        Get
            Return Me.MaxY - Me.MinY
        End Get
    End Property

    Public ReadOnly Property Width As Double
        Get
            Return Me.MaxX - Me.MinX
        End Get
    End Property

    Public ReadOnly Property MinMaxZM As Double
        Get
            Return Double.NaN
        End Get
    End Property

    ''' <summary>
    ''' Checks only MinX for NaN.
    ''' </summary>
    Public ReadOnly Property MaxMinXYDefined As Boolean Implements IExtent.MaxMinXYDefined
        Get
            Return Not Double.IsNaN(_minX)
        End Get
    End Property

    Public Function Overlaps(feature As Feature) As Boolean
        ' A missing feature is treated as not overlapping.
        If feature Is Nothing Then Return False

        If Double.IsNaN(feature.MinX) OrElse Double.IsNaN(feature.MinY) Then
            'This feature has no point values associated with it.
            Return False
        End If

        ' Touching edges count as overlap, because each test is a strict comparison. The same rule
        ' holds in every Overlaps overload.
        If _maxX < feature.MinX Then Return False
        If _minX > feature.MaxX Then Return False
        If _minY > feature.MaxY Then Return False
        If _maxY < feature.MinY Then Return False

        Return True
    End Function

    Public Function Overlaps(segments As IEnumerable(Of SegmentM)) As Boolean
        ' Stops at the first segment whose bounding box touches the raster. An empty sequence
        ' returns False.
        For Each segment In segments
            If Overlaps(segment.MinX, segment.MaxX, segment.MinY, segment.MaxY) Then Return True
        Next

        Return False
    End Function

    Public Function Overlaps(raster As RasterM) As Boolean
        If raster Is Nothing Then Return False

        If _maxX < raster.MinX Then Return False
        If _minX > raster.MaxX Then Return False
        If _minY > raster.MaxY Then Return False
        If _maxY < raster.MinY Then Return False

        Return True
    End Function

    Public Function Overlaps(minX As Double, maxX As Double, minY As Double, maxY As Double) As Boolean
        If _maxX < minX Then Return False
        If _minX > maxX Then Return False
        If _minY > maxY Then Return False
        If _maxY < minY Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Inclusive on all four sides, like Contains(x, y).
    ''' </summary>
    Public Function Overlaps(pt As PointM) As Boolean
        If _maxX < pt.X Then Return False
        If _minX > pt.X Then Return False
        If _minY > pt.Y Then Return False
        If _maxY < pt.Y Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Compares the doubles exactly with no tolerance, so edges that differ only by rounding are
    ''' unequal.
    ''' </summary>
    Public Function EqualXY(extent As Extent) As Boolean
        If extent Is Nothing Then Return False

        If _maxX <> extent.MaxX Then Return False
        If _minX <> extent.MinX Then Return False
        If _maxY <> extent.MaxY Then Return False
        If _minY <> extent.MinY Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Compares the counts and the extent but not the cell size. Two rasters built by different
    ''' Assign overloads can therefore be equal here and still have different cell sizes.
    ''' </summary>
    Public Function EqualRasterM(rast As RasterM) As Boolean
        If rast Is Nothing Then Return False
        If _rows <> rast.Rows Then Return False
        If _cols <> rast.Cols Then Return False
        If _maxX <> rast.MaxX Then Return False
        If _minX <> rast.MinX Then Return False
        If _maxY <> rast.MaxY Then Return False
        If _minY <> rast.MinY Then Return False

        Return True
    End Function

    Public Function Copy() As RasterM
        ' Copies through Assign(raster), so the cell size is carried over exactly.
        Return New RasterM(Me)
    End Function

    ''' <summary>
    ''' ReDim Preserve keeps existing values up to the new length and allocates a new array when
    ''' values is Nothing. The array ends up with exactly Rows * Cols elements.
    ''' </summary>
    Public Sub EnsureArraySize(ByRef values() As Single)
        If values Is Nothing OrElse values.Count <> _rows * _cols Then
            ReDim Preserve values(_rows * _cols - 1)
        End If
    End Sub

    Public Sub EnsureArraySize(ByRef values() As Byte)
        If values Is Nothing OrElse values.Count <> _rows * _cols Then
            ReDim Preserve values(_rows * _cols - 1)
        End If
    End Sub

    ''' <summary>
    ''' Splits the flattened index with integer division and Mod. With 4 columns, n = 9 gives row 2,
    ''' column 1.
    ''' </summary>
    Public Sub SetCellTileRasterM(ByVal n As Integer, tileSize As Integer, raster As RasterM)
        SetCellTileRasterM(n \ _cols, n Mod _cols, tileSize, raster)
    End Sub

    Public Sub SetCellTileRasterM(ByVal row As Integer, col As Integer, tileSize As Integer, ByVal raster As RasterM)
        ' Reassigns the target raster to cover exactly one cell of this grid, split into tileSize
        ' by tileSize sub-cells. The derived cell size is CellSize / tileSize, for example 10 / 4
        ' = 2.5.
        raster.Assign(tileSize, tileSize, CellMaxX(col), CellMinX(col), CellMaxY(row), CellMinY(row))
    End Sub

    Public Function ComputeSubRaster(rowIdx As Integer, colIdx As Integer, newRasterWidth As Integer) As RasterM
        ' Returns a new raster covering the given cell, with newRasterWidth sub-cells on each
        ' side, anchored at the cell's upper-left corner.
        Return New RasterM(New PointM(CellMinX(colIdx), CellMaxY(rowIdx)), newRasterWidth, newRasterWidth, Me.CellSize / newRasterWidth)

    End Function

    Public Function GetCellRasterM(cellIdx As Integer, numCells As Integer) As RasterM
        ' Starts from the dummy raster, whose values are all replaced by SetCellTileRasterM before
        ' it is returned.
        Dim ret As New RasterM()

        SetCellTileRasterM(cellIdx, numCells, ret)

        Return ret
    End Function

    Public Function ExtendRaster(addLeft As Integer, addRight As Integer, addTop As Integer, addBottom As Integer) As RasterM

        ' Adds whole cells on each side, so the new grid stays aligned with this one. With cell
        ' size 10 and MinX 0, addLeft = 2 moves MinX to -20 and adds 2 columns. The constructor
        ' then recomputes the cell size from the new extent.
        Return New RasterM(_rows + addTop + addBottom, _cols + addRight + addLeft, _maxX + _cellSize * addRight, _minX - _cellSize * addLeft, _maxY + _cellSize * addTop, _minY - _cellSize * addBottom)

    End Function

    Public Function CreateRegisteredRaster(newUL As PointM, newLR As PointM) As RasterM

        ' Buffers are measured in cells. They are positive when the requested corner lies outside
        ' this raster and negative when it lies inside.
        Dim leftBuffer = (MinX - newUL.X) / _cellSize
        Dim topBuffer = (newUL.Y - MaxY) / _cellSize

        Dim rightBuffer = (newLR.X - MaxX) / _cellSize
        Dim bottomBuffer = (MinY - newLR.Y) / _cellSize

        ' Ceiling rounds each buffer up to whole cells, so the result covers the requested corners
        ' on this raster's cell lattice. For example, MinX 0, cell size 10 and newUL.X = -25 give
        ' a buffer of 2.5, which becomes 3 cells, so the new MinX is -30.
        Return ExtendRaster(Math.Ceiling(leftBuffer), Math.Ceiling(rightBuffer), Math.Ceiling(topBuffer), Math.Ceiling(bottomBuffer))

    End Function

    Public ReadOnly Property CellSize As Double
        Get
            Return _cellSize
        End Get
    End Property

    Public ReadOnly Property CellArea As Double
        Get
            Return _cellSize * _cellSize
        End Get
    End Property

    Public Function Row(y As Double) As Integer
        ' Rows grow downward from the top edge. With MaxY 100 and cell size 10, y = 75 gives
        ' floor(2.5) = 2. A y exactly on the bottom edge gives Rows, one past the last row, even
        ' though Contains accepts that point.
        Dim zzz As Double = Math.Floor((_maxY - y) / _cellSize)

        ' Clamps before the value is stored as an Integer, because converting a Double outside the
        ' Int32 range would overflow. Points far off the grid can therefore still be handled.
        If zzz >= Int32.MaxValue Then Return Int32.MaxValue
        If zzz <= Int32.MinValue Then Return Int32.MinValue
        Return zzz

    End Function

    Public Function Col(x As Double) As Integer
        ' The same scheme as Row, measured rightward from MinX. A point on the right edge gives
        ' Cols, one past the last column.
        Dim zzz As Double = Math.Floor((x - _minX) / _cellSize)

        If zzz >= Int32.MaxValue Then Return Int32.MaxValue
        If zzz <= Int32.MinValue Then Return Int32.MinValue
        Return zzz
    End Function

    Public Function RowD(y As Double) As Double
        ' Fractional row position with no flooring or clamping. Cell centers fall at .5, which
        ' GetBilinearWeights relies on.
        Return (_maxY - y) / _cellSize
    End Function

    Public Function ColD(x As Double) As Double
        Return (x - _minX) / _cellSize
    End Function

    ''' <summary>
    ''' Fills the implicit return variable. The result is not clamped to the grid.
    ''' </summary>
    Public Function RowCol(pt As PointM) As RowColM
        RowCol.Row = Row(pt.Y)
        RowCol.Col = Col(pt.X)
    End Function

    Public Sub ColAndFraction(x As Double, ByRef c As Integer, ByRef frac As Single)
        c = Col(x)
        ' The fraction is the position inside the column, in [0, 1). With MinX 0 and cell size 10,
        ' x = 37 gives c = 3 and frac = 0.7.
        frac = (x - CellMinX(c)) / CellSize 'The decimal portion of the Col.

        'Provide some protection.
        If c < 0 Then
            ' Points left of the grid snap to the first column at its left edge, and points right
            ' of it snap to the last column at its right edge (frac 1). The fraction computed
            ' above is then replaced.
            c = 0
            frac = 0
        ElseIf c >= _cols Then
            c = _cols - 1
            frac = 1.0
        End If
    End Sub

    Public Sub RowAndFraction(y As Double, ByRef r As Integer, ByRef frac As Single)

        r = Row(y)
        ' The fraction is measured downward from the row's top edge. With MaxY 100 and cell size
        ' 10, y = 83 gives r = 1 and frac = 0.7.
        frac = (CellMaxY(r) - y) / CellSize 'The decimal portion of the row.

        'Provide some protection.
        If r < 0 Then
            r = 0
            frac = 0
        ElseIf r >= _rows Then
            r = _rows - 1
            frac = 1.0
        End If
    End Sub

    ''' <summary>
    ''' Returns up to four cells around the point, with weights that sum to 1 for interpolating
    ''' cell-center values. Points outside the raster return empty lists.
    ''' </summary>
    Public Sub GetBilinearWeights(ptm As PointM, ByRef indexes As List(Of Integer), ByRef weights As List(Of Single))
        'This routine assumes an ordering as follows:
        'A--B
        '|\ |
        '| \|
        'D--C

        'Initialize the data in the calling procedure
        indexes = New List(Of Integer)
        ' New lists replace whatever the caller passed in, so an early exit still leaves the
        ' caller with empty, non-null lists.
        weights = New List(Of Single)

        'Make sure our point is in the raster
        If Not Contains(ptm) Then Exit Sub

        'If there's only one cell then assign the weight as one.
        If CellCount = 1 Then
            ' A single cell has no neighbours to interpolate with, so it takes the full weight.
            indexes.Add(0)
            weights.Add(1.0)
            Exit Sub
        End If

        'First find the row/col coordinate of the nearest center for this point.
        Dim rowPos As Double = RowD(ptm.Y)
        ' Cell centers sit at .5 in these fractional coordinates, so the fractional part shows
        ' which side of its cell's center the point lies on.
        Dim colPos As Double = ColD(ptm.X)

        Dim r0 As Integer = Math.Floor(rowPos)
        Dim c0 As Integer = Math.Floor(colPos)

        Dim r1, c1 As Integer

        ' After these branches, r1 is the row of the bracketing center pair that lies above the
        ' point and r0 the row below it. Likewise c1 is the column to the left and c0 the column
        ' to the right. With cell size 10, Top 100, Left 0 and the point (12, 83), rowPos = 1.7
        ' gives r1 = 1 and r0 = 2, and colPos = 1.2 gives c1 = 0 and c0 = 1.
        If rowPos - r0 >= 0.5 Then
            r1 = r0
            r0 += 1
        Else
            r1 = r0 - 1
        End If

        If colPos - c0 >= 0.5 Then
            c1 = c0
            c0 += 1
        Else
            c1 = c0 - 1
        End If

        'Now get the X and Y values from the two best rows/cols
        'Y direction
        Dim y0 As Double = Top - (0.5 + r0) * CellSize
        ' Center heights of the two rows. In the example above they are y1 = 85 and y0 = 75, which
        ' bracket 83.
        Dim y1 As Double = Top - (0.5 + r1) * CellSize

        'X direction
        Dim x0 As Double = Left + (0.5 + c0) * CellSize
        ' Center offsets of the two columns. In the example they are x1 = 5 and x0 = 15, which
        ' bracket 12.
        Dim x1 As Double = Left + (0.5 + c1) * CellSize

        'This is the quad surrounding the best rowcol.
        Dim quad As New QuadrilateralShape(New PointM(x1, y1), New PointM(x0, y1),
                                            New PointM(x0, y0), New PointM(x1, y0))

        Dim wA, wB, wC, wD As Double
        ' The corners are passed as A top-left, B top-right, C bottom-right and D bottom-left,
        ' matching the diagram, so each weight pairs with the cell at that corner below.
        quad.InterpolationWeights(ptm, wA, wB, wC, wD)

        ' Near the border, r1 or r0 can fall at -1 or at Rows, and c1 or c0 at -1 or at Cols.
        ' Those corners are skipped, so a point in the upper half of row 0 keeps only row 0 cells.
        If r1 >= 0 AndAlso r1 < Rows Then
            If c1 >= 0 AndAlso c1 < Cols Then
                Dim i As Integer = CellIndex(r1, c1)
                indexes.Add(i)
                weights.Add(wA)
            End If

            If c0 >= 0 AndAlso c0 < Cols Then
                Dim i As Integer = CellIndex(r1, c0)
                indexes.Add(i)
                weights.Add(wB)
            End If
        End If

        If r0 >= 0 AndAlso r0 < Rows Then
            If c1 >= 0 AndAlso c1 < Cols Then
                Dim i As Integer = CellIndex(r0, c1)
                indexes.Add(i)
                weights.Add(wD)
            End If

            If c0 >= 0 AndAlso c0 < Cols Then
                Dim i As Integer = CellIndex(r0, c0)
                indexes.Add(i)
                weights.Add(wC)
            End If
        End If

        ' With all four corners present, the weights from InterpolationWeights are used unchanged.
        ' With none present there is nothing to scale.
        If indexes.Count = 0 OrElse indexes.Count = 4 Then Exit Sub

        'We may be missing a value or two, so adjust the weights.

        Dim weightSum = weights.Sum
        For n = 0 To weights.Count - 1
            ' Rescales the surviving corner weights so that they again sum to 1.
            weights(n) /= weightSum
        Next

    End Sub


    ''' <summary>
    ''' Weights this raster's cells by how much of the polygon falls in each. It rasterizes the
    ''' polygon on a finer temporary grid and counts the fine cells whose centers land in each cell
    ''' of this raster.
    ''' </summary>
    Public Sub GetWeights(pgon As Polygon, rasterizerCellCount As Integer, ByRef indexes As List(Of Integer), ByRef weights As List(Of Single))
        indexes = New List(Of Integer)
        weights = New List(Of Single)

        Dim pgonExt = pgon.ComputeExtent

        If Not ComputeExtent().Intersects(pgonExt) Then Exit Sub

        ' The fine grid covers only the polygon's extent and holds at most rasterizerCellCount
        ' cells, so that argument sets the precision of the weights.
        Dim rast = ComputeRasterM(rasterizerCellCount, pgonExt)

        Dim inpoly(rast.CellCount - 1) As Boolean

        ' Returns empty lists when rasterization reports failure.
        If Not pgon.Rasterize(rast, inpoly) Then Exit Sub

        'Get a total cell count of the cells in the rasterized polygon ("chosen cells")
        Dim chosenCellCount As Integer = 0

        'Get a dictionary of cellIndexes in the weightsRaster to the number of chosen cells
        'overlying them.
        Dim cellCountsDict As New Dictionary(Of Integer, Integer)

        For n = 0 To inpoly.Length - 1
            If inpoly(n) = False Then Continue For

            ' Counts every chosen fine cell, including those whose centers lie outside this
            ' raster. The weights therefore sum to less than 1 when the polygon extends past the
            ' grid.
            chosenCellCount += 1

            'What cell of this raster does it overly?
            Dim center = rast.CellCenter(n)
            If Me.Contains(center) Then
                Dim i As Integer = CellIndex(center)
                Dim currentCount As Integer
                If cellCountsDict.TryGetValue(i, currentCount) Then
                    cellCountsDict(i) = currentCount + 1
                Else
                    cellCountsDict(i) = 1
                End If
            End If
        Next

        For Each kvp In cellCountsDict
            indexes.Add(kvp.Key)
            ' Each weight is the share of the polygon's fine cells in that cell. For example, with
            ' 200 chosen cells of which 150 fall in cell 7 and 50 fall outside, cell 7 gets 0.75.
            weights.Add(CSng(kvp.Value) / chosenCellCount)
        Next

    End Sub

    Public Function InterpolationWeights(x As Double, y As Double, mode As InterpolationMode) As InterpolationData
        ' Returns the default structure, whose Count is 0.
        If Not Contains(x, y) Then Return Nothing

        Dim idw As New InterpolationData()

        'Get the CenterData for the Row and Col
        Select Case mode
            Case InterpolationMode.Nearest
                ' Nearest gives a single index with weight 1. Only this mode fills the result, so
                ' for the other modes Count returns 0.
                idw = New InterpolationData(CellIndex(x, y), 1.0)
            Case InterpolationMode.Linear
        End Select

        Return idw
    End Function

    Public Shared Function InterpolateMidsideValue(length As Single, f0 As Single, fp0 As Single, f1 As Single, fp1 As Single) As Double
        ' This is the cubic Hermite value at the midpoint of an interval, given the end values f0
        ' and f1, the end slopes fp0 and fp1, and the interval length. For example, length 4, f0 =
        ' f1 = 0, fp0 = 1 and fp1 = -1 give 0 + 4 * 2 * 0.125 = 1.
        Return (f0 + f1) * 0.5 + length * (fp0 - fp1) * 0.125F
    End Function

    Public Overloads Function Contains(PointM As PointM) As Boolean
        Return Contains(PointM.X, PointM.Y)
    End Function

    Public Overloads Function Contains(pt As Point2Double) As Boolean
        Return Contains(pt.X, pt.Y)
    End Function

    Public Overloads Function Contains(x As Double, y As Double) As Boolean
        ' Inclusive on every edge, so points on the right or bottom edge are contained even though
        ' Col and Row map them one past the last column or row.
        If x < _minX Then Return False
        If x > _maxX Then Return False
        If y < _minY Then Return False
        If y > _maxY Then Return False

        Return True
    End Function

    Public Overloads Function Contains(extent As IExtent) As Boolean
        ' True only when the whole extent lies inside this raster, with shared edges allowed.
        If extent.MinX < _minX Then Return False
        If extent.MaxX > _maxX Then Return False
        If extent.MinY < _minY Then Return False
        If extent.MaxY > _maxY Then Return False

        Return True
    End Function

    Public Overloads Function Contains(minX As Double, maxX As Double, minY As Double, maxY As Double) As Boolean
        If minX < _minX Then Return False
        If maxX > _maxX Then Return False
        If minY < _minY Then Return False
        If maxY > _maxY Then Return False

        Return True
    End Function

    Public Function CellMaxX(col As Integer) As Double
        ' Cell edges are computed from the origin and the cell size, not from MaxX. For column 3
        ' with MinX 0 and cell size 10, CellMinX is 30 and CellMaxX is 40.
        Return _minX + _cellSize * (col + 1)
    End Function

    Public Function CellMinX(col As Integer) As Double
        Return _minX + _cellSize * col
    End Function

    Public Function CellCenterX(col As Integer) As Double
        Return _minX + _cellSize * (col + 0.5)
    End Function
    ''' <summary>
    ''' The top edge of a row. Y decreases as the row number grows, so CellMaxY(2) with MaxY 100 and
    ''' cell size 10 is 80, and CellMinY(2) is 70.
    ''' </summary>
    Public Function CellMaxY(row As Integer) As Double
        Return _maxY - _cellSize * row
    End Function
    Public Function CellMinY(row As Integer) As Double
        Return _maxY - _cellSize * (row + 1)
    End Function
    Public Function CellCenterY(row As Integer) As Double
        Return _maxY - _cellSize * (row + 0.5)
    End Function

    ''' <summary>
    ''' Computes the center directly from row and column, with no bounds check.
    ''' </summary>
    Public Function CellCenter(row As Integer, col As Integer) As PointM
        CellCenter.X = _minX + _cellSize * (col + 0.5)
        CellCenter.Y = _maxY - _cellSize * (row + 0.5)
    End Function

    ''' <summary>
    ''' Splits the flattened index with Cell2DIndex before taking the center.
    ''' </summary>
    Public Function CellCenter(cellIndex As Integer) As PointM
        Dim r, c As Integer
        Cell2DIndex(cellIndex, r, c)
        Return CellCenter(r, c)
    End Function

    ''' <summary>
    ''' Follows the pixel convention of PixelPoint and CreatePixelPoint, where X is the column and Y
    ''' is the row.
    ''' </summary>
    Public Function CellCenter(drawingPoint As System.Drawing.Point) As PointM
        CellCenter.X = _minX + _cellSize * (drawingPoint.X + 0.5)
        CellCenter.Y = _maxY - _cellSize * (drawingPoint.Y + 0.5)
    End Function

    Public Function CellExtent(cellIdx As Integer) As Extent
        ' Integer division and Mod split the index. The Extent is built in maxX, minX, maxY, minY
        ' order, the same order ComputeExtent uses.
        Return Me.CellExtent(cellIdx \ _cols, cellIdx Mod _cols)
    End Function

    Public Function CellExtent(row As Integer, col As Integer) As Extent
        Return New Extent(CellMaxX(col), CellMinX(col), CellMaxY(row), CellMinY(row))
    End Function

    Public Function ComputeExtent() As Extent
        Return New Extent(_maxX, _minX, _maxY, _minY)
    End Function

    ''' <summary>
    ''' Tests against a single cell's edges, with touching edges counting as overlap.
    ''' </summary>
    Public Function CellOverlaps(row As Integer, col As Integer, feature As Feature) As Boolean
        If feature Is Nothing Then Return False

        If CellMaxX(col) < feature.MinX Then Return False
        If CellMinX(col) > feature.MaxX Then Return False
        If CellMinY(row) > feature.MaxY Then Return False
        If CellMaxY(row) < feature.MinY Then Return False

        Return True
    End Function

    Public Overloads Function RowColRange(otherRaster As RasterM, otherCol As Integer, otherRow As Integer) As RowColRangeM
        Dim minX As Double = otherRaster.CellMinX(otherCol)
        ' The local names are inverted: minY holds the cell's top and maxY its bottom. The
        ' argument order on the return line swaps them back, so the callee receives the bottom as
        ' minY and the top as maxY.
        Dim minY As Double = otherRaster.CellMaxY(otherRow)
        Dim maxX As Double = otherRaster.CellMaxX(otherCol)
        Dim maxY As Double = otherRaster.CellMinY(otherRow)


        Return RowColRange(minX, maxX, maxY, minY, True)
    End Function

    Public Overloads Function RowColRange(feature As Feature, limitToRaster As Boolean) As RowColRangeM
        Return RowColRange(feature.MinX, feature.MaxX, feature.MinY, feature.MaxY, limitToRaster)
    End Function

    Public Overloads Function RowColRange(extent As Extent, limitToRaster As Boolean) As RowColRangeM
        Return RowColRange(extent.MinX, extent.MaxX, extent.MinY, extent.MaxY, limitToRaster)
    End Function

    Public Overloads Function RowColRange(raster As RasterM, limitToRaster As Boolean) As RowColRangeM
        Return RowColRange(raster.MinX, raster.MaxX, raster.MinY, raster.MaxY, limitToRaster)
    End Function

    Public Overloads Function RowColRange(point As PointM, offset As Double, limitToRaster As Boolean) As RowColRangeM
        Return RowColRange(point.X - offset, point.X + offset, point.Y - offset, point.Y + offset, limitToRaster)
    End Function

    ''' <summary>
    ''' Returns an inclusive block of rows and columns. MinRow comes from maxY and MaxRow from minY,
    ''' because rows count downward from the top.
    ''' </summary>
    Public Overloads Function RowColRange(minX As Double, maxX As Double, minY As Double, maxY As Double, limitToRaster As Boolean) As RowColRangeM
        'MaxY More positive, min less positive.
        If limitToRaster Then
            ' With limiting on, an edge that reaches past the raster's own edge snaps to the first
            ' or last row or column. A range lying wholly beyond the raster on the far side still
            ' yields indices outside 0..Cols-1 or 0..Rows-1.
            If minX <= _minX Then RowColRange.MinCol = 0 Else RowColRange.MinCol = Col(minX)
            If maxX >= _maxX Then RowColRange.MaxCol = _cols - 1 Else RowColRange.MaxCol = Col(maxX)

            If minY <= _minY Then RowColRange.MaxRow = _rows - 1 Else RowColRange.MaxRow = Row(minY)
            If maxY >= _maxY Then RowColRange.MinRow = 0 Else RowColRange.MinRow = Row(maxY)
        Else
            ' Without limiting, the indices can be negative or past the end, and callers must
            ' range-check them.
            RowColRange.MinCol = Col(minX)
            RowColRange.MaxCol = Col(maxX)

            RowColRange.MinRow = Row(maxY)
            RowColRange.MaxRow = Row(minY)
        End If
    End Function

    ''' <summary>
    ''' The end is inclusive at x + width, so the block spans width + 1 columns before clipping. For
    ''' example, x = 2 and width = 3 give a rectangle 4 columns wide. Returns False, leaving rect
    ''' untouched, when the block misses the grid entirely.
    ''' </summary>
    Public Function RectangleInRange(x As Integer, y As Integer, width As Integer, height As Integer, ByRef rect As System.Drawing.Rectangle) As Boolean
        Dim y1 As Integer = y
        Dim y2 As Integer = y + height

        Dim x1 As Integer = x
        Dim x2 As Integer = x + width

        If (y2 < 0) OrElse (y1 >= _rows) Then Return False
        If (x2 < 0) OrElse (x1 >= _cols) Then Return False

        If y1 < 0 Then y1 = 0
        If y2 >= _rows Then y2 = _rows - 1
        If x1 < 0 Then x1 = 0
        If x2 >= _cols Then x2 = _cols - 1

        rect = New System.Drawing.Rectangle(x1, y1, x2 - x1 + 1, y2 - y1 + 1)

        Return True
    End Function

    Public Function PixelPoint(pointM As PointM) As System.Drawing.Point
        ' Fills the implicit return value with the column as X and the row as Y, without clamping.
        PixelPoint.X = Col(pointM.X)
        PixelPoint.Y = Row(pointM.Y)
    End Function

    Public Function CreatePixelPoint(point As PointM) As System.Drawing.Point
        Return New System.Drawing.Point(Col(point.X), Row(point.Y))
    End Function

    Public Function CreatePixelPoint(point As Point2Double) As System.Drawing.Point
        Return New System.Drawing.Point(Col(point.X), Row(point.Y))
    End Function

    Public Function CreatePixelPoint(Point As Point) As System.Drawing.Point
        Return New System.Drawing.Point(Col(Point.X), Row(Point.Y))
    End Function

    Public Function CreatePixelPoint(x As Double, y As Double) As System.Drawing.Point
        Return New System.Drawing.Point(Col(x), Row(y))
    End Function

    ''' <summary>
    ''' Converts the points to pixel cells. With skipRepeats on, NaN points are dropped and
    ''' consecutive points in the same cell collapse to one, so a polyline becomes a list of
    ''' distinct cell steps.
    ''' </summary>
    Public Function CreatePixelPoints(points As MultiPoint, Optional skipRepeats As Boolean = True) As System.Drawing.Point()
        Dim ret(points.Count - 1) As System.Drawing.Point

        If skipRepeats Then
            Dim idx = 0
            For n = 0 To points.Count - 1
                If Double.IsNaN(points.X(n)) OrElse Double.IsNaN(points.Y(n)) Then Continue For

                Dim c As Integer = Col(points.X(n))
                Dim r As Integer = Row(points.Y(n))
                ' Compares only with the last kept cell, so a cell revisited later in the line is
                ' kept again.
                If idx <= 0 OrElse ret(idx - 1).X <> c OrElse ret(idx - 1).Y <> r Then
                    ret(idx) = New System.Drawing.Point(c, r)
                    idx += 1
                End If
            Next

            If idx <> points.Count Then
                ' Trims to the kept count. When every point is NaN, idx is 0 and ReDim Preserve
                ' ret(-1) leaves an empty array.
                ReDim Preserve ret(idx - 1)
            End If
        Else
            For n = 0 To points.Count - 1
                ' Without skipping, NaN coordinates are not filtered on this path.
                Dim c As Integer = Col(points.X(n))
                Dim r As Integer = Row(points.Y(n))
                ret(n) = New System.Drawing.Point(c, r)
            Next
        End If

        Return ret
    End Function

    ''' <summary>
    ''' The same as the overload above, except that each point goes through the transform before its
    ''' column and row are taken. There is no NaN filtering on this path.
    ''' </summary>
    Public Function CreatePixelPoints(points As MultiPoint, transform As Transform, Optional skipRepeats As Boolean = True) As System.Drawing.Point()
        Dim ret(points.Count - 1) As System.Drawing.Point

        If skipRepeats Then
            Dim idx = 0
            For n = 0 To points.Count - 1
                Dim ptm As PointM = points.PointM(n)
                transform.TransformPointM(ptm)

                Dim c As Integer = Col(ptm.X)
                Dim r As Integer = Row(ptm.Y)
                If idx <= 0 OrElse ret(idx - 1).X <> c OrElse ret(idx - 1).Y <> r Then
                    ret(idx) = New System.Drawing.Point(c, r)
                    idx += 1
                End If
            Next

            If idx <> points.Count Then
                ReDim Preserve ret(idx - 1)
            End If
        Else
            For n = 0 To points.Count - 1
                Dim ptm As PointM = points.PointM(n)
                transform.TransformPointM(ptm)
                Dim c As Integer = Col(ptm.X)
                Dim r As Integer = Row(ptm.Y)
                ret(n) = New System.Drawing.Point(c, r)
            Next
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Handles the inclusive index range startIndex..endIndex and always collapses consecutive
    ''' repeats. The result can hold from 1 to endIndex - startIndex + 1 cells.
    ''' </summary>
    Public Function CreatePixelPoints(points As MultiPoint, startIndex As Integer, endIndex As Integer) As System.Drawing.Point()
        Dim ret(endIndex - startIndex) As System.Drawing.Point

        Dim idx = 0
        For n = startIndex To endIndex
            Dim c As Integer = Col(points.X(n))
            Dim r As Integer = Row(points.Y(n))
            If idx <= 0 OrElse ret(idx - 1).X <> c OrElse ret(idx - 1).Y <> r Then
                ret(idx) = New System.Drawing.Point(c, r)
                idx += 1
            End If
        Next

        If idx <> ret.Count Then
            ReDim Preserve ret(idx - 1)
        End If

        Return ret
    End Function

    Public Function CreatePixelPoints(points As MultiPoint, transform As Transform, startIndex As Integer, endIndex As Integer) As System.Drawing.Point()
        Dim ret(endIndex - startIndex) As System.Drawing.Point

        Dim idx = 0
        For n = startIndex To endIndex
            Dim ptm As PointM = points(n)
            transform.TransformPointM(ptm)
            Dim c As Integer = Col(ptm.X)
            Dim r As Integer = Row(ptm.Y)
            If idx <= 0 OrElse ret(idx - 1).X <> c OrElse ret(idx - 1).Y <> r Then
                ret(idx) = New System.Drawing.Point(c, r)
                idx += 1
            End If
        Next

        If idx <> ret.Count Then
            ReDim Preserve ret(idx - 1)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Reads only the first count entries of x and y, so the arrays can be longer than count.
    ''' </summary>
    Public Function CreatePixelPoints(count As Integer, x() As Double, y() As Double, Optional skipRepeats As Boolean = True) As System.Drawing.Point()
        Dim ret(count - 1) As System.Drawing.Point

        If skipRepeats Then
            Dim idx = 0
            For n = 0 To count - 1
                Dim c As Integer = Col(x(n))
                Dim r As Integer = Row(y(n))
                If idx <= 0 OrElse ret(idx - 1).X <> c OrElse ret(idx - 1).Y <> r Then
                    ret(idx) = New System.Drawing.Point(c, r)
                    idx += 1
                End If
            Next

            If idx <> count Then
                ReDim Preserve ret(idx - 1)
            End If
        Else
            For n = 0 To count - 1
                Dim c As Integer = Col(x(n))
                Dim r As Integer = Row(y(n))
                ret(n) = New System.Drawing.Point(c, r)
            Next
        End If

        Return ret
    End Function

    Public Function RowsInRange(minY As Double, maxY As Double, ByRef minRow As Integer, ByRef maxRow As Integer) As Boolean
        ' A band that only touches the raster's top or bottom edge counts as outside.
        If minY >= _maxY Then Return False
        If maxY <= _minY Then Return False

        minRow = Row(maxY)
        maxRow = Row(minY)

        ' Clamps only the side that can run past the grid: Row(maxY) can be negative and Row(minY)
        ' can reach Rows or more.
        If minRow < 0 Then minRow = 0
        If maxRow > _rows - 1 Then maxRow = _rows - 1

        Return True
    End Function

    ''' <summary>
    ''' Lists every cell the segment passes through, from A's cell to B's cell, as a 4-connected
    ''' path, so each step changes the row or the column but not both. The path always holds
    ''' |deltaRow| + |deltaCol| + 1 cells, and cells off the grid are not removed.
    ''' </summary>
    Public Function SegmentRowCols(segment As SegmentM) As RowColMs
        SegmentRowCols = New RowColMs
        Dim row1 As Integer = Row(segment.A.Y)
        Dim col1 As Integer = Col(segment.A.X)
        Dim row2 As Integer = Row(segment.B.Y)
        Dim col2 As Integer = Col(segment.B.X)
        Dim deltaCol As Integer = col2 - col1
        Dim deltaRow As Integer = row2 - row1
        Dim deltaX As Double = segment.DeltaX
        Dim deltaY As Double = segment.DeltaY

        If deltaCol = 0 And deltaRow = 0 Then
            SegmentRowCols.Add(row1, col1)
        ElseIf deltaCol = 0 Then
            ' Step takes the sign of deltaRow, so the loop counts up or down toward row2 and
            ' includes both ends.
            For r = row1 To row2 Step Math.Sign(deltaRow)
                SegmentRowCols.Add(r, col1)
            Next
        ElseIf deltaRow = 0 Then
            For c = col1 To col2 Step Math.Sign(deltaCol)
                SegmentRowCols.Add(row1, c)
            Next
        Else
            Dim c = col1
            Dim r = row1
            SegmentRowCols.Add(r, c)
            Dim yValueOfCrossX As Double
            Dim xValueOfCrossY As Double
            ' The four branches cover the four directions of travel. Moving down uses the current
            ' row's bottom edge (CellMinY) and moving up its top edge. Moving right uses the
            ' column's right edge (CellMaxX) and moving left its left edge.
            If deltaCol > 0 Then
                If deltaRow > 0 Then
                    While c <> col2 Or r <> row2
                        ' Both ratios measure how far along the segment, from A, it meets the next
                        ' row boundary and the next column boundary. Despite the names,
                        ' yValueOfCrossX belongs to the row boundary and xValueOfCrossY to the
                        ' column boundary.
                        yValueOfCrossX = (CellMinY(r) - segment.A.Y) / deltaY
                        xValueOfCrossY = (CellMaxX(c) - segment.A.X) / deltaX
                        ' Whichever boundary is met first decides the step. Once the column
                        ' reaches col2 only rows advance, and rows advance only while r has not
                        ' reached row2, so neither index overshoots B's cell.
                        If (yValueOfCrossX < xValueOfCrossY And r < row2) Or c = col2 Then
                            r += 1
                        Else
                            c += 1
                        End If
                        SegmentRowCols.Add(r, c)
                    End While
                Else
                    While c <> col2 Or r <> row2
                        yValueOfCrossX = (CellMaxY(r) - segment.A.Y) / deltaY
                        xValueOfCrossY = (CellMaxX(c) - segment.A.X) / deltaX
                        If (yValueOfCrossX < xValueOfCrossY And r > row2) Or c = col2 Then
                            r -= 1
                        Else
                            c += 1
                        End If
                        SegmentRowCols.Add(r, c)
                    End While
                End If
            Else
                If deltaRow > 0 Then
                    While c <> col2 Or r <> row2
                        yValueOfCrossX = (CellMinY(r) - segment.A.Y) / deltaY
                        xValueOfCrossY = (CellMinX(c) - segment.A.X) / deltaX
                        If (yValueOfCrossX < xValueOfCrossY And r < row2) Or c = col2 Then
                            r += 1
                        Else
                            c -= 1
                        End If
                        SegmentRowCols.Add(r, c)
                    End While
                Else
                    While c <> col2 Or r <> row2
                        yValueOfCrossX = (CellMaxY(r) - segment.A.Y) / deltaY
                        xValueOfCrossY = (CellMinX(c) - segment.A.X) / deltaX
                        If (yValueOfCrossX < xValueOfCrossY And r > row2) Or c = col2 Then
                            r -= 1
                        Else
                            c -= 1
                        End If
                        SegmentRowCols.Add(r, c)
                    End While
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Runs the same traversal as SegmentRowCols but collects flattened indices into the caller's
    ''' list, which is cleared first. AddCell drops indices outside 0.._maxCell.
    ''' </summary>
    Public Sub SegmentCells(segment As SegmentM, cells As List(Of Integer))
        cells.Clear()

        Dim row1 As Integer = Row(segment.A.Y)
        Dim col1 As Integer = Col(segment.A.X)

        Dim row2 As Integer = Row(segment.B.Y)
        Dim col2 As Integer = Col(segment.B.X)

        Dim deltaCol As Integer = col2 - col1
        Dim deltaRow As Integer = row2 - row1

        Dim deltaX As Double = segment.DeltaX
        Dim deltaY As Double = segment.DeltaY

        If deltaCol = 0 And deltaRow = 0 Then 'Same cell
            ' Start and end fall in the same cell, so exactly one index is added at most.
            AddCell(row1, col1, cells)

        ElseIf deltaCol = 0 Then

            For r = row1 To row2 Step Math.Sign(deltaRow)
                AddCell(r, col1, cells)
            Next

        ElseIf deltaRow = 0 Then
            For c = col1 To col2 Step Math.Sign(deltaCol)
                AddCell(row1, c, cells)
            Next

        Else

            Dim c = col1
            Dim r = row1
            AddCell(r, c, cells)

            Dim yValueOfCrossX As Double
            Dim xValueOfCrossY As Double

            If deltaCol > 0 Then
                If deltaRow > 0 Then
                    While c <> col2 Or r <> row2
                        ' These ratios and the stepping rule work exactly as in SegmentRowCols, so
                        ' each loop pass moves one row or one column toward B's cell.
                        yValueOfCrossX = (CellMinY(r) - segment.A.Y) / deltaY
                        xValueOfCrossY = (CellMaxX(c) - segment.A.X) / deltaX
                        If (yValueOfCrossX < xValueOfCrossY And r < row2) Or c = col2 Then
                            r += 1
                        Else
                            c += 1
                        End If

                        AddCell(r, c, cells)
                    End While
                Else
                    While c <> col2 Or r <> row2
                        yValueOfCrossX = (CellMaxY(r) - segment.A.Y) / deltaY
                        xValueOfCrossY = (CellMaxX(c) - segment.A.X) / deltaX
                        If (yValueOfCrossX < xValueOfCrossY And r > row2) Or c = col2 Then
                            r -= 1
                        Else
                            c += 1
                        End If

                        AddCell(r, c, cells)
                    End While
                End If
            Else
                If deltaRow > 0 Then
                    While c <> col2 Or r <> row2
                        yValueOfCrossX = (CellMinY(r) - segment.A.Y) / deltaY
                        xValueOfCrossY = (CellMinX(c) - segment.A.X) / deltaX
                        If (yValueOfCrossX < xValueOfCrossY And r < row2) Or c = col2 Then
                            r += 1
                        Else
                            c -= 1
                        End If

                        AddCell(r, c, cells)
                    End While
                Else
                    While c <> col2 Or r <> row2
                        yValueOfCrossX = (CellMaxY(r) - segment.A.Y) / deltaY
                        xValueOfCrossY = (CellMinX(c) - segment.A.X) / deltaX
                        If (yValueOfCrossX < xValueOfCrossY And r > row2) Or c = col2 Then
                            r -= 1
                        Else
                            c -= 1
                        End If

                        AddCell(r, c, cells)
                    End While
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Checks only the flattened index against 0.._maxCell, not the row and column separately.
    ''' </summary>
    Private Sub AddCell(r As Integer, c As Integer, cells As List(Of Integer))
        Dim idx = CellIndex(r, c)
        If idx >= 0 AndAlso idx <= _maxCell Then
            cells.Add(idx)
        End If
    End Sub

    ''' <summary>
    ''' Draws this raster's cell boundaries into a color buffer laid out on plotRaster's grid. Each
    ''' boundary is drawn as a line one pixel wide.
    ''' </summary>
    Public Sub PlotCellGridlines(plotRaster As RasterM, colors As Integer(), color As Integer)
        If Not plotRaster.Overlaps(Me) Then Return
        ' Only cells of this raster that lie over plotRaster are drawn.
        Dim range As RowColRangeM = RowColRange(plotRaster, True)

        ' The loop runs to MaxRow + 1 so that the bottom edge of the last row, CellMaxY(MaxRow +
        ' 1), is also drawn.
        For r = range.MinRow To range.MaxRow + 1
            plotRaster.HorizontalLine(colors, color, CellMinX(range.MinCol), CellMaxX(range.MaxCol), CellMaxY(r))
        Next

        ' Likewise, MaxCol + 1 adds the right edge of the last column.
        For c = range.MinCol To range.MaxCol + 1
            plotRaster.VerticalLine(colors, color, CellMaxY(range.MinRow), CellMinY(range.MaxRow), CellMinX(c))
        Next
    End Sub

    ''' <summary>
    ''' Paints one pixel row of a row-major colors buffer sized for this grid.
    ''' </summary>
    Public Sub HorizontalLine(colors() As Integer, color As Integer, left As Double, right As Double, y As Double)
        If y < _minY OrElse y > _maxY Then Exit Sub
        ' A y exactly on the bottom edge makes Row return Rows, so the value is clamped to the
        ' last row.
        Dim idx = Math.Min(Row(y), _rows - 1) * _cols
        Dim c1 As Integer = Math.Max(Col(left), 0)
        Dim c2 As Integer = Math.Min(Col(right), _cols - 1)
        For c = c1 To c2
            colors(idx + c) = color
        Next
    End Sub

    Public Sub VerticalLine(colors() As Integer, color As Integer, top As Double, bottom As Double, x As Double)
        ' Paints one pixel column, stepping the flattened index by Cols per row. A line on the
        ' right edge is clamped to the last column.
        If x < _minX OrElse x > _maxX Then Exit Sub
        Dim c = Math.Min(Col(x), _cols - 1)
        Dim idx1 As Integer = Math.Max(Row(top), 0)
        Dim idx2 As Integer = Math.Min(Row(bottom), _rows - 1)
        Dim idx = idx1 * _cols + c
        For r = idx1 To idx2
            colors(idx) = color
            idx += _cols
        Next
    End Sub

    ''' <summary>
    ''' Uses the extent's edges in maxX, minX, maxY, minY order.
    ''' </summary>
    Public Shared Function ComputeRasterM(maxCellCount As Integer, extent As IExtent) As RasterM
        Return ComputeRasterM(maxCellCount, extent.MaxX, extent.MinX, extent.MaxY, extent.MinY)
    End Function

#Region "ComputeRasterM Routines"


    ''' <summary>
    ''' Picks the column count near sqrt(maxCellCount * aspect) and the row count as maxCellCount \
    ''' cols. The cell size makes cols - 1 cells span the width, and the grid is then centered on
    ''' the extent. For example, 100 cells over a 200 by 50 extent give 20 columns, 5 rows and a
    ''' cell size of max(200 / 19, 50 / 4) = 12.5.
    ''' </summary>
    Public Shared Function ComputeRasterMOld(maxCellCount As Integer, maxX As Double, minX As Double, maxY As Double, minY As Double) As RasterM
        Dim rows As Integer 'At most maxCellCount
        Dim cols As Integer 'At most maxCellCount and cols * rows < maxCellCount
        Dim cellSize As Double

        Dim width As Double = maxX - minX
        Dim height As Double = maxY - minY

        If maxCellCount = 1 Then
            rows = 1
            cols = 1
            cellSize = Math.Max(width, height) * 1.0001
        ElseIf width > height Then
            cols = Math.Floor(Math.Sqrt(maxCellCount * width / height))
            rows = maxCellCount \ cols
            If rows < 2 Then
                cols = maxCellCount
                rows = 1

                cellSize = Math.Max(width / (cols - 1), height * 1.01)
            Else
                cellSize = Math.Max(width / (cols - 1), height / (rows - 1))
            End If
        Else
            rows = Math.Floor(Math.Sqrt(maxCellCount * height / width))
            cols = maxCellCount \ rows
            If cols < 2 Then
                cols = 1
                rows = maxCellCount

                cellSize = Math.Max(height / (rows - 1), width * 1.01)
            Else
                cellSize = Math.Max(width / (cols - 1), height / (rows - 1))
            End If
        End If

        'Expand our raster's extent by half a cell size
        Dim centerX As Double = minX + 0.5 * width
        Dim centerY As Double = minY + 0.5 * height
        Dim rw As Double = 0.5 * cols * cellSize 'Half the raster width
        Dim rh As Double = 0.5 * rows * cellSize 'Half the raster height

        maxX = centerX + rw
        minX = centerX - rw
        maxY = centerY + rh
        minY = centerY - rh

        Return New RasterM(rows, cols, maxX, minX, maxY, minY)
    End Function

    Public Shared Function ComputeRasterM(maxCellCount As Integer, maxX As Double, minX As Double, maxY As Double, minY As Double) As RasterM
        ' A single point gets one cell.
        If maxX = minX AndAlso maxY = minY Then maxCellCount = 1

        If maxX = minX Then
            ' A zero width is widened so that the aspect ratio and cell size stay finite. At x = 0
            ' the width becomes ±0.01, at x = 100 it becomes 99..101, and at x = -100 it becomes
            ' -101..-99.
            If maxX = 0 Then
                maxX += 0.01
                minX -= 0.01
            ElseIf maxX > 0 Then
                maxX *= 1.01
                minX *= 0.99
            Else
                maxX *= 0.99
                minX *= 1.01
            End If
        End If

        If maxY = minY Then
            If maxY = 0 Then
                maxY += 0.01
                minY -= 0.01
            ElseIf maxY > 0 Then
                maxY *= 1.01
                minY *= 0.99
            Else
                maxY *= 0.99
                minY *= 1.01
            End If
        End If

        Dim rows As Integer 'At most maxCellCount
        Dim cols As Integer 'At most maxCellCount and cols * rows < maxCellCount
        Dim cellSize As Double

        Dim width As Double = maxX - minX
        Dim height As Double = maxY - minY
        Dim widthHeightRatio As Double = width / height

        'Can we use a 1D setup?
        If maxCellCount <= 1 Then
            rows = 1
            cols = 1
            maxCellCount = 1
        ElseIf height = 0 Then
            rows = 1
            cols = maxCellCount
        ElseIf width = 0 Then
            rows = maxCellCount
            cols = 1
        Else
            ' rows times ratio gives the columns, so rows * cols is at most maxCellCount. For
            ' example, 1000 cells over a 400 by 100 extent give a ratio of 4, floatRows =
            ' sqrt(250) = 15.81, 15 rows and 63 columns, for 945 cells.
            Dim floatRows As Double = Math.Sqrt(maxCellCount / widthHeightRatio)
            cols = Math.Floor(floatRows * widthHeightRatio)
            rows = Math.Floor(floatRows)

            'We know from prior that maxCellCount >= 2
            If rows = 0 Then
                rows = 1
                cols = maxCellCount
            ElseIf cols = 0 Then
                cols = 1
                rows = maxCellCount
            End If
        End If

        'This is our cellSize
        cellSize = Math.Max(height / rows, width / cols) * 1.01

        'Expand our raster's extent by half a cell size
        Dim centerX As Double = minX + 0.5 * width
        Dim centerY As Double = minY + 0.5 * height
        Dim rw As Double = 0.5 * cols * cellSize 'Half the raster width
        Dim rh As Double = 0.5 * rows * cellSize 'Half the raster height

        maxX = centerX + rw
        minX = centerX - rw
        maxY = centerY + rh
        minY = centerY - rh

        ' The constructor re-derives the cell size as max(width / cols, height / rows), which
        ' gives back the value computed above, because the extent was built from it.
        Return New RasterM(rows, cols, maxX, minX, maxY, minY)
    End Function
#End Region

    ''' <summary>
    ''' Resizes to _maxCell + 1 elements. Unlike EnsureArraySize this does not preserve contents, so
    ''' a resized buffer comes back zeroed.
    ''' </summary>
    Public Sub EnsureBufferSize(Of T)(ByRef a() As T)
        If a Is Nothing Then
            ReDim a(_maxCell)
        ElseIf a.Count <> _maxCell + 1 Then
            ReDim a(_maxCell)
        End If
    End Sub


#Region " Ascii Raster Writers "

    Public Sub WriteWorldFile(filename As String)
        ' A world file has six lines: the x pixel size, two rotation terms of 0, the negative y
        ' pixel size, and the x and y of the center of the upper-left cell.
        Dim lines(5) As String
        lines(0) = _cellSize.ToString
        lines(1) = "0"
        lines(2) = "0"
        ' The y size is negative because rows run downward. The line is built by prefixing "-" to
        ' the x size text.
        lines(3) = "-" & lines(0)
        lines(4) = Format(MinX + _cellSize * 0.5, "")
        lines(5) = Format(MaxY - _cellSize * 0.5, "")

        File.WriteAllLines(Utilities.Path.CreateWorldFilename(filename), lines)
    End Sub

    ''' <summary>
    ''' Writes an ASCII header beside the data file with the extension changed to .hdr. The header
    ''' gives the lower-left corner, the cell size and the no-data value, and the existing header
    ''' file is deleted before it is written.
    ''' </summary>
    Public Sub WriteFloatHeaderfile(filename As String, noData As Single)
        Dim lines As New List(Of String)
        lines.Add("ncols          " & _cols)
        lines.Add("nrows          " & _rows)
        lines.Add("xllcorner      " & _minX)
        lines.Add("yllcorner      " & _minY)
        lines.Add("cellsize       " & _cellSize)
        lines.Add("NODATA_value   " & noData)
        lines.Add("byteorder       LSBFIRST")

        lines.Add("NoData         " & noData)

        Dim hdrFilename As String = Path.ChangeExtension(filename, "hdr")

        File.Delete(hdrFilename)
        File.WriteAllLines(hdrFilename, lines)
    End Sub
    ''' <summary>
    ''' Writes a BIL-style header for a 32-bit, single-band, little-endian ("I") file with no
    ''' skipped bytes. The ulxmap and ulymap values are the center of the upper-left cell, not its
    ''' corner.
    ''' </summary>
    Public Sub WriteIntegerHeaderfile(filename As String, noData As Integer)
        Dim lines As New List(Of String)
        lines.Add("ncols          " & _cols)
        lines.Add("nrows          " & _rows)

        lines.Add("nband          1")
        lines.Add("nbits          32")
        lines.Add("byteorder      I")
        lines.Add("layout         bil")
        lines.Add("skipbytes      0")
        lines.Add("ulxmap         " & _minX + _cellSize * 0.5)
        lines.Add("ulymap         " & _maxY - _cellSize * 0.5)


        lines.Add("xdim           " & _cellSize)
        lines.Add("ydim           " & _cellSize)

        Dim hdrFilename As String = Path.ChangeExtension(filename, "hdr")

        File.Delete(hdrFilename)
        File.WriteAllLines(hdrFilename, lines)
    End Sub

    Public Sub ExportAsFLT(filename As String, data() As Single, nodata As Single)
        ' The data must hold exactly one value per cell in row-major order.
        If Rows * Cols <> data.Length Then Throw New ArgumentException("Data isn't the appropriate length.")


        Dim bytes(data.Length * 4 - 1) As Byte
        ' Copies the Singles' raw bytes, 4 per value, in memory order.
        Buffer.BlockCopy(data,
                         0,
                         bytes,
                         0,
                         bytes.Count)

        ' Creates the target folder when it is missing, so that the data file and the header can
        ' be written.
        If Not Directory.Exists(Path.GetDirectoryName(filename)) Then
            Directory.CreateDirectory(Path.GetDirectoryName(filename))
        End If

        File.Delete(filename)
        File.WriteAllBytes(filename, bytes)

        ' The header is written after the data, using the same base name.
        WriteFloatHeaderfile(filename, nodata)
    End Sub

    Public Sub ExportAsFLT(filename As String, mask As BitArray)
        Dim data(Rows * Cols - 1) As Single

        For r = 0 To Rows - 1
            For c = 0 To Cols - 1
                ' VB converts True to -1, so set bits export as -1.0 and clear bits as 0. The
                ' -9999 no-data value never occurs in the output. The mask must cover Rows * Cols
                ' entries.
                data(r * Cols + c) = CInt(mask(r * Cols + c))
            Next
        Next

        ExportAsFLT(filename, data, -9999)
    End Sub

    Public Sub ExportAsFLT(filename As String, mask() As Byte)
        Dim data(Rows * Cols - 1) As Single

        For r = 0 To Rows - 1
            For c = 0 To Cols - 1
                ' Byte values export unchanged as floats, for example 3 becomes 3.0.
                data(r * Cols + c) = CInt(mask(r * Cols + c))
            Next
        Next

        ExportAsFLT(filename, data, -9999)
    End Sub

    Public Sub ExportAsFLT(filename As String, mask() As Boolean)
        Dim data(Rows * Cols - 1) As Single

        For r = 0 To Rows - 1
            For c = 0 To Cols - 1
                ' Boolean cells export as -1.0 for True and 0.0 for False, as with the BitArray
                ' overload.
                data(r * Cols + c) = CInt(mask(r * Cols + c))
            Next
        Next

        ExportAsFLT(filename, data, -9999)
    End Sub

#End Region

End Class
