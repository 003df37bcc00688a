using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.Vectors;
using Geospatial.Transformers;

namespace Geospatial.Rasters
{
    /// <summary>
    /// This class stores important data for a raster.
    /// </summary>
    [System.Diagnostics.DebuggerDisplay("X:({Left} to {Right}) Y:({Bottom} to {Top}) CellSize:{CellSize}")]
    public class RasterDefinition : IExtent
		{
        /// <summary>
        /// Rows count downward from MaxY and columns rightward from MinX, so row 0 is the top row.
        /// Every constructor anchors the upper-left corner and derives the right and bottom edges
        /// from the cell size and the counts.
        /// </summary>
        private readonly int _rows;
        private readonly int _cols;

        public Extent Extent { get; }

        public double MinX { get { return Extent.MinX; } }
        public double MaxX { get { return Extent.MaxX; } }
        public double MinY { get { return Extent.MinY; } }
        public double MaxY { get { return Extent.MaxY; } }
        public double Left { get { return MinX; } }
        public double Right { get { return MaxX; } }
        public double Top { get { return MaxY; } }
        public double Bottom { get { return MinY; } }

        public double Width { get { return Extent.Width; } }
        public double Height { get { return Extent.Height; } }
        public double Area { get { return Extent.Area; } }

        public int Rows { get { return _rows; } }
        public int Cols { get { return _cols; } }
        public int CellCount
        {
            get
            {
                // A grid of more than int.MaxValue cells reports -1; 50000 by 50000 is 2.5e9
                // cells, for example. IsCorrectSize and Transform then work with -1.
                var cc = CellCountLong;
                if (cc > int.MaxValue)
                    return -1;
                return (int)cc;
            }
        }
        /// <summary>
        /// Casting rows to long before multiplying keeps the product from overflowing int.
        /// </summary>
        public long CellCountLong { get { return (long)_rows * _cols; } }

        public double CellSize { get; }
        public double CellArea { get { return CellSize * CellSize; } }

        /// <summary>
        /// One ten-millionth of a cell, so CellSize 30 gives 3e-6. RowsInRange and ColsInRange use
        /// it to ignore a range edge sitting on a cell boundary.
        /// </summary>
        public double RoughlyEpsilon { get { return CellSize / 1e7; } }
        /// <summary>
        /// Fraction of a pixel within which PixelRangeOptions.BoundsContained snaps a bound onto a grid line.
        /// </summary>
        const double BoundsSnapFraction = 1e-7;

        public double CenterX { get { return (MinX + MaxX) / 2; } }
        public double CenterY { get { return (MinY + MaxY) / 2; } }
        public Point Center { get { return new Point(CenterX, CenterY); } }

        #region "--------------- Constructors -----------------------"
        /// <summary>
        /// The raster that is not there: a null reference, which IsNull() reports.
        /// </summary>
        public static readonly RasterDefinition NullRaster = null;

        public static RasterDefinition InfinitePlane(double cellSize)
        {
            return new RasterDefinition(Extent.EffectivelyInfinite, cellSize);
        }
        public static RasterDefinition UnitRaster(int numCellsPerSide = 1)
        {
            return new RasterDefinition(Extent.UnitExtent(), numCellsPerSide, numCellsPerSide);
        }
        public bool IsValid()
        {
            // Zero-size or zero-count grids are invalid; CellSize itself is not checked here.
            return Width > 0 && Height > 0 && Rows > 0 && Cols > 0;
        }

        /// <summary>
        /// Generate a RasterDefinition that's roughly "targetExtent" but with
        /// cells of width of height of roughly "cellSize." Specifics will be
        /// rounded.
        /// </summary>
        /// <param name="targetExtent"></param>
        /// <param name="cellSize"></param>
        public RasterDefinition(Extent targetExtent, double cellSize)
        {
            // Zero or negative cell sizes and null extents are rejected before any division.
            if (cellSize <= 0)
                throw new ArgumentException("cellSize");
            if (targetExtent.IsNull())
                throw new ArgumentException("targetExtent");

            // Math.Round sends halves to even, so 2.5 cells become 2 and 3.5 become 4. A span
            // shorter than half a cell still gets one row or column.
            int rows = (int)Math.Round(targetExtent.Height / cellSize);
            int cols = (int)Math.Round(targetExtent.Width / cellSize);

            rows = Math.Max(rows, 1);
            cols = Math.Max(cols, 1);

            _rows = rows;
            _cols = cols;

            this.CellSize = cellSize;

            // Only the top-left corner is kept; right and bottom are recomputed so the extent is
            // always a whole number of cells. Example: Top 100, Height 10.4, cellSize 2 gives 5
            // rows and Bottom 90, not 89.6.
            double minX = targetExtent.Left;
            double maxY = targetExtent.Top;

            double maxX = minX + _cols * cellSize;
            double minY = maxY - _rows * cellSize;
            Extent = new Extent(minX, maxX, minY, maxY);
        }
        /// <summary>
        /// Generate a tight RasterDefinition around the Extent specified by targetExtent of size rows x cols.
        /// </summary>
        /// <param name="targetExtent"></param>
        /// <param name="rows"></param>
        /// <param name="cols"></param>
        public RasterDefinition(Extent targetExtent, int rows, int cols) :
            this(targetExtent.UpperLeft, Math.Max(targetExtent.Width / cols, targetExtent.Height / rows), rows, cols)
        {
        }

        /// <summary>
        /// No argument checks here; the extent is anchored at the corner and spans exactly rows by
        /// cols cells.
        /// </summary>
        public RasterDefinition(Point upperLeftCorner, double cellSize, int rows, int cols)
        {
            _rows = rows;
            _cols = cols;
            this.CellSize = cellSize;
            double minX = upperLeftCorner.X;
            double maxY = upperLeftCorner.Y;
            double maxX = minX + cols * cellSize;
            double minY = maxY - rows * cellSize;
            Extent = new Extent(minX, maxX, minY, maxY);
        }
        #endregion
        #region "--------------- Indexing stuff ---------------------"
        public int Row(double y)
        {
            // Floor sends points above the top edge to negative rows. A point on a row boundary
            // belongs to the row below: with MaxY 100 and CellSize 10, y 90 is row 1, and y equal
            // to MinY gives Rows, one past the last row.
            double idx = Math.Floor((Extent.MaxY - y) / CellSize);
            // Clamp before the cast, since converting an out-of-range or infinite double to int
            // gives an unspecified value.
            if (idx >= int.MaxValue)
                return int.MaxValue;
            if (idx <= int.MinValue)
                return int.MinValue;
            return (int)idx;
        }
        public int Col(double x)
        {
            // x equal to MaxX gives Cols, one past the last column, so a point on the right edge
            // passes Contains but is out of bounds.
            var idx = Math.Floor((x - Extent.MinX) / CellSize);
            if (idx >= int.MaxValue)
                return int.MaxValue;
            if (idx <= int.MinValue)
                return int.MinValue;
            return (int)idx;
        }

        public double FractionalRow(double y)
        {
            return ((MaxY - y) / CellSize);
        }
        public double FractionalCol(double x)
        {
            return ((x - MinX) / CellSize);
        }

        /// <summary>
        /// For a point, compute its 1D index in to the raster's
        /// buffer. NOTE: no checking is done to any sort of bounds!
        /// </summary>
        public int CellIndex(Point pt)
        {
            int rowIdx = Row(pt.Y);
            int colIdx = Col(pt.X);
            return CellIndex(rowIdx, colIdx);
        }
        public int CellIndex(Pixel rowcol)
        {
            return CellIndex(rowcol.Row, rowcol.Column);
        }
        /// <summary>
        /// Given row-col indexes, give back the 1D index in to
        /// the raster's buffer.
        /// </summary>
        public int CellIndex(int row, int col)
        {
            // Row-major with no bounds check. An out-of-range column lands in another row: col
            // equal to Cols in row 0 gives the index of row 1, column 0.
            return col + row * this._cols;
        }
        public int CellIndex(double x, double y)
        {
            return CellIndex(Row(y), Col(x));
        }
        public static int Compute1DIndex(int nCols, int row, int col)
        {
            return col + (row * nCols);
        }
        public static void Compute2DIndex(int nCols, int idx1D, out int row, out int col)
        {
            // Floor on the double quotient. nCols must be nonzero, since idx1D % 0 throws
            // DivideByZeroException.
            row = (int)Math.Floor((double)idx1D / nCols);
            col = idx1D % nCols;
        }
        /// <summary>
        /// Return the 1D index of the point. But if it's a bad index
        /// (out of bounds of the raster) then return -1.
        /// </summary>
        public int CellIndexBounded(Point pt)
        {
            // Points on the right or bottom edge map one past the last column or row, so they also
            // return -1.
            var px = CellIndex2D(pt);
            if (InBounds(px))
                return px.To1D(Cols);
            else
                return -1;
        }
        public void CellIndex2D(int idx1D, out int r, out int c)
        {
            r = (int)Math.Floor((double)idx1D / Cols);
            c = (idx1D % Cols);
        }
        public Pixel CellIndex2D(int idx1D)
        {
            CellIndex2D(idx1D, out int r, out int c);
            return new Pixel(r, c);
        }
        /// <summary>The same for a 64-bit index, as block and tile indices are passed.</summary>
        public Pixel CellIndex2D(long idx1D) => CellIndex2D(checked((int)idx1D));
        public Pixel CellIndex2D(Point pt)
        {
            return new Pixel(Row(pt.Y), Col(pt.X));
        }

        public bool InBounds(Pixel px)
        {
            return
                px.Row >= 0 && px.Row < Rows &&
                px.Column >= 0 && px.Column < Cols;
        }

        public Pixel TransformIndexingToSubSpace(PixelRange pxRange, Pixel globalSpacePixel)
        {
            // Subtracting the range's top-left moves a global pixel into range-local indexing;
            // TransformIndexingToGlobalSpace adds it back, so the two undo each other.
            return new Pixel(globalSpacePixel.Row - pxRange.Top, globalSpacePixel.Column - pxRange.Left);
        }

        public Pixel TransformIndexingToGlobalSpace(PixelRange pxRange, Pixel subspacePixel)
        {
            return new Pixel(subspacePixel.Row + pxRange.Top, subspacePixel.Column + pxRange.Left);
        }

        public bool InRange(Pixel i2d)
        {
            return InRange(i2d.Row, i2d.Column);
        }
        public bool InRange(int row, int col)
        {
            if (row >= 0 && row < _rows && col >= 0 && col < _cols)
                return true;
            return false;
        }
        public void ColAndFraction(double x, out int c, out double frac)
        {
            c = Col(x);
            // frac is the position inside the column, 0 at its left edge and 1 at its right.
            // Outside the grid the column is clamped: left of MinX gives column 0 with frac 0,
            // right of the last column gives Cols - 1 with frac 1.
            frac = ((x - CellMinX(c)) / CellSize);

            if (c < 0)
            {
                c = 0;
                frac = 0.0;
            }
            else if (c >= _cols)
            {
                c = _cols - 1;
                frac = 1.0;
            }
        }
        public void RowAndFraction(double y, out int r, ref double frac)
        {
            r = Row(y);
            // Here frac runs downward from the row's top edge. Clamping mirrors ColAndFraction:
            // above the grid gives row 0 with frac 0, below it the last row with frac 1.
            frac = ((CellMaxY(r) - y) / CellSize);

            if (r < 0)
            {
                r = 0;
                frac = 0.0;
            }
            else if (r >= _rows)
            {
                r = _rows - 1;
                frac = 1.0;
            }
        }
        /// <summary>
        /// A raster is claimed to be "registered" if it's
        /// grid boundaries (not cells!) line up with this raster's.
        /// To do that, the number of cells per units has to
        /// be the same.
        /// </summary>
        public bool IsRegistered(RasterDefinition otherRaster, double tol = 1e-5)
        {
            if (otherRaster == null)
                throw new ArgumentNullException("otherRaster");

            // tol is in coordinate units for the cell size, but in cells for the corner offset
            // below.
            if (Math.Abs(CellSize - otherRaster.CellSize) > tol)
                return false;

            if (Extent.UpperLeft == otherRaster.Extent.UpperLeft)
                return true;

            double difX = Extent.UpperLeft.X - otherRaster.Extent.UpperLeft.X;
            double difY = Extent.UpperLeft.Y - otherRaster.Extent.UpperLeft.Y;

            //If you take separation distance of two UL corners and divide by CellSize, you'll get a number
            //like 103.85 if they don't line up and 104.00 if they do. It's not ever going to be 104.01 or anything,
            //it will be an exact INTEGER or an exact integer + 0.5. So just check it within tol...

            double normDifX = difX / CellSize;
            // The offset is measured in this raster's cells. Example: CellSize 10 and corners 1040
            // apart give 104, so the rasters are registered; 1038.5 apart gives 103.85, so they
            // are not.
            if (Math.Abs(Math.Round(normDifX) - normDifX) > tol)
                return false;
            double normDifY = difY / CellSize;
            if (Math.Abs(Math.Round(normDifY) - normDifY) > tol)
                return false;

            return true;
        }

        #endregion
        #region "--------------- Containment ------------------------"
        public bool Contains(IPoint pt)
        {
            return Extent.Contains(pt.X, pt.Y);
        }
        public bool Contains(Point pt)
        {
            return Extent.Contains(pt.X, pt.Y);
        }
        public bool Contains(double x, double y)
        {
            return Extent.Contains(x, y);
        }
        public bool ContainsAll(params Point[] pts)
        {
            foreach (var pt in pts)
                if (!Contains(pt))
                    return false;
            return true;
        }
        public bool ContainsAny(params Point[] pts)
        {
            foreach (var pt in pts)
                if (Contains(pt))
                    return true;
            return false;
        }
        public bool ContainsExtent(IExtent extent)
        {
            var ext = extent.Extent;
            // Edges are inclusive, so an extent equal to the grid's own is contained.
            if (
                ext.MinX < MinX ||
                ext.MaxX > MaxX ||
                ext.MinY < MinY ||
                ext.MaxY > MaxY
            )
                return false;
            return true;
        }
        public bool ContainsExtent(double minX, double maxX, double minY, double maxY)
        {
            if (
                minX < MinX ||
                maxX > MaxX ||
                minY < MinY ||
                maxY > MaxY
            )
                return false;
            return true;
        }

        public bool Overlaps(Polygon pgon)
        {
            return Overlaps((IEnumerable<Segment>)pgon.Segments);
        }
        public bool Overlaps(IEnumerable<Segment> segments)
        {
            // Only each segment's bounding box is tested against the grid, not the polygon's
            // interior. An empty sequence returns false.
            foreach (var seg in segments)
            {
                if (Overlaps(seg.MinX, seg.MaxX, seg.MinY, seg.MaxY))
                    return true;
            }
            return false;
        }
        public bool Overlaps(RasterDefinition raster)
        {
            if (raster == null)
                return false;

            if (MaxX < raster.MinX) return false;
            if (MinX > raster.MaxX) return false;
            if (MinY > raster.MaxY) return false;
            if (MaxY < raster.MinY) return false;

            return true;
        }
        public bool Overlaps(Extent ext)
        {
            return Overlaps(ext.MinX, ext.MaxX, ext.MinY, ext.MaxY);
        }
        public bool Overlaps(double minX, double maxX, double minY, double maxY)
        {
            // Strict comparisons, so extents that only share an edge or a corner count as
            // overlapping.
            if (MaxX < minX) return false;
            if (MinX > maxX) return false;
            if (MinY > maxY) return false;
            if (MaxY < minY) return false;

            return true;
        }
        public bool Overlaps(Point pt)
        {
            if (MaxX < pt.X) return false;
            if (MinX > pt.X) return false;
            if (MinY > pt.Y) return false;
            if (MaxY < pt.Y) return false;
            return true;
        }

        public PixelRange GetUnboundedPixelRange(Extent ext)
        {
            // No clipping: the result can lie partly or wholly outside the grid, and a max edge on
            // a cell boundary reaches into the next row or column.
            var rowRange = Row(ext.MaxY);
            var colRange = Col(ext.MinX);

            var maxRow = Row(ext.MinY);
            var maxCol = Col(ext.MaxX);

            return new PixelRange(rowRange, maxRow, colRange, maxCol);
        }
        public PixelRange GetPixelRange(RasterDefinition raster, PixelRangeOptions rangeOptions = PixelRangeOptions.PartialPixelCovered)
        {
            return GetPixelRange(raster.Extent, rangeOptions);
        }
        public PixelRange GetPixelRange(double minX, double maxX, double minY, double maxY, PixelRangeOptions rangeOptions = PixelRangeOptions.PartialPixelCovered)
        {
            return GetPixelRange(new Extent(minX, maxX, minY, maxY), rangeOptions);
        }
        public PixelRange GetPixelRange(Extent ext, PixelRangeOptions rangeOptions = PixelRangeOptions.PartialPixelCovered)
        {
            int minRow, maxRow;
            int minCol, maxCol;

            // NullRange comes back when the extent misses the grid or no row or column meets the
            // option's rule.
            if (!RowsInRange(ext.MinY, ext.MaxY, out minRow, out maxRow, rangeOptions))
                return PixelRange.NullRange;

            if (!ColsInRange(ext.MinX, ext.MaxX, out minCol, out maxCol, rangeOptions))
                return PixelRange.NullRange;

            var ret = new PixelRange(minRow, maxRow, minCol, maxCol);
            return ret;
        }
        /// <summary>
        /// Same test as IsValidRange, without the null check.
        /// </summary>
        public bool InRange(PixelRange pr)
        {
            return
                pr.MinRow >= 0 &&
                pr.MinCol >= 0 &&
                pr.MaxRow < Rows &&
                pr.MaxCol < Cols;
        }

        /// <summary>
        /// An exact half always goes toward negative infinity: 2.5 gives 2 and -2.5 gives -3. Other
        /// values go to Math.Round, so its round-to-even rule never sees a tie.
        /// </summary>
        private static int Round_HalfGoesLower(double value)
        {
            if (Math.Abs(value - Math.Truncate(value)) == 0.5)
                return (int)Math.Floor(value);
            return (int)Math.Round(value);
        }
        private static int Round_HalfGoesHigher(double value)
        {
            if (Math.Abs(value - Math.Truncate(value)) == 0.5)
                return (int)Math.Ceiling(value);
            return (int)Math.Round(value);
        }
        /// <summary>
        /// Given UL and LR corner coordinates, this function 
        /// converts the possibly-non-pixel-center coordinates
        /// to PIXELS. This returns the pixel row indexes that are
        /// enclosed by this one.
        /// </summary>
        /// <returns>If false, could be out of range or NO PIXELS touched.</returns>
        public bool RowsInRange(double minY, double maxY, out int minRow, out int maxRow, PixelRangeOptions rangeOptions = PixelRangeOptions.PartialPixelCovered)
        {
            // An extent that only touches the top or bottom edge of the grid counts as no overlap
            // here, although Overlaps treats touching as overlap. minRow and maxRow are -1
            // whenever false is returned.
            if (minY >= MaxY || maxY <= MinY) //This point range doesn't overlap with this grid! That's cool!
            {
                minRow = -1;
                maxRow = -1;
                return false;
            }

            if (rangeOptions == PixelRangeOptions.PartialPixelCovered)
            {
                //A min or max value on the very border of a pixel could result in a value where floating point error
                //focks things up. Specifically, in the `maxRow` case it could get 
                //bumped down a row when it wasn't touching that row AT ALL. We will fix that by rounding max to PixEpsilon.
                minRow = Row(maxY);
                maxRow = Row(minY);

                var frac = FractionalRow(minY);
                // Example: MaxY 100, CellSize 10, minY 80. Row(80) is 2, but the range only meets
                // row 2 along its top edge, so maxRow drops to 1. The maxRow > minRow test keeps
                // at least one row.
                if (maxRow > minRow && (frac - Math.Floor(frac) < RoughlyEpsilon))
                    maxRow--;
            }
            else if (rangeOptions == PixelRangeOptions.CenterPixelCovered)
            {
                //Note, we're dealing with FRACTIONAL rows here. So this is computing floating point error within
                //a cell... Specifically, an * .i5 FP issue...

                //Row values are flipped WRT Y values!
                minRow = Round_HalfGoesLower(FractionalRow(maxY));
                maxRow = Round_HalfGoesLower(FractionalRow(minY)) - 1;

                if (maxRow < minRow)
                {
                    minRow = -1;
                    maxRow = -1;
                    return false;
                }
            }
            else if (rangeOptions == PixelRangeOptions.CompletePixelCovered)
            {
                // A row counts only when it lies wholly inside the range. Example: MaxY 100,
                // CellSize 10, y from 70 to 95 gives ceil(0.5) = 1 and floor(3) - 1 = 2, so rows 1
                // and 2, spanning 90 down to 70.
                minRow = (int)Math.Ceiling(FractionalRow(maxY));
                maxRow = (int)Math.Floor(FractionalRow(minY)) - 1;

                if (maxRow < minRow)
                {
                    minRow = -1;
                    maxRow = -1;
                    return false;
                }
            }
            else if (rangeOptions == PixelRangeOptions.BoundsContained)
            {
                // Row values are flipped WRT Y values: maxY gives the first row.
                minRow = (int)Math.Floor(FractionalRow(maxY) + BoundsSnapFraction);
                maxRow = (int)Math.Ceiling(FractionalRow(minY) - BoundsSnapFraction) - 1;
                if (maxRow < minRow || maxRow < 0 || minRow > _rows - 1)
                {
                    minRow = -1;
                    maxRow = -1;
                    return false;
                }
            }
            else
            {
                throw new NotImplementedException();
            }

            // Only the outer indexes are clamped, so a range reaching past the grid keeps the part
            // that overlaps it.
            if (minRow < 0) minRow = 0;
            if (maxRow > _rows - 1) maxRow = _rows - 1;

            return true;
        }
        public bool ColsInRange(double minX, double maxX, out int minCol, out int maxCol, PixelRangeOptions rangeOptions = PixelRangeOptions.PartialPixelCovered)
        {
            if (minX >= MaxX || maxX <= MinX) //This point range doesn't overlap with this grid at all! So that's cool!
            {
                minCol = -1;
                maxCol = -1;
                return false;
            }

            if (rangeOptions == PixelRangeOptions.PartialPixelCovered)
            {
                //A min or max value on the very border of a pixel could result in a value where floating point error
                //focks things up. Specifically, in the `maxCol` case it could get 
                //bumped down a column when it wasn't touching that column AT ALL. We will fix that by rounding max to PixEpsilon.
                minCol = Col(minX);
                maxCol = Col(maxX);

                var frac = FractionalCol(maxX);
                if ((maxCol > minCol) && (frac - Math.Floor(frac) < RoughlyEpsilon))
                    maxCol--;
            }
            else if (rangeOptions == PixelRangeOptions.CenterPixelCovered)
            {
                //Note, we're dealing with FRACTIONAL cols here. So this is computing floating point error within
                //a cell... Specifically, an * .i5 FP issue...
                minCol = Round_HalfGoesLower(FractionalCol(minX));
                // As for rows, the edge nearer the origin is inclusive: a column whose center sits
                // on minX counts, one whose center sits on maxX does not.
                maxCol = Round_HalfGoesLower(FractionalCol(maxX)) - 1;
                if (maxCol < minCol)
                {
                    minCol = -1;
                    maxCol = -1;
                    return false;
                }
            }
            else if (rangeOptions == PixelRangeOptions.CompletePixelCovered)
            {
                minCol = (int)Math.Ceiling(FractionalCol(minX));
                maxCol = (int)Math.Floor(FractionalCol(maxX)) - 1;
                if (maxCol < minCol)
                {
                    minCol = -1;
                    maxCol = -1;
                    return false;
                }
            }
            else if (rangeOptions == PixelRangeOptions.BoundsContained)
            {
                minCol = (int)Math.Floor(FractionalCol(minX) + BoundsSnapFraction);
                maxCol = (int)Math.Ceiling(FractionalCol(maxX) - BoundsSnapFraction) - 1;
                if (maxCol < minCol || maxCol < 0 || minCol > _cols - 1)
                {
                    minCol = -1;
                    maxCol = -1;
                    return false;
                }
            }
            else
            {
                throw new NotImplementedException();
            }

            if (minCol < 0) minCol = 0;
            if (maxCol > _cols - 1) maxCol = _cols - 1;

            return true;
        }
        #endregion
        #region "--------------- Blocking ---------------------------"

        /// <summary>
        /// Return a BlockSize equal to the overall size of this raster.
        /// </summary>
        public BlockSize FullBlockSize()
        {
            return new BlockSize(Rows, Cols);
        }

        /// <summary>
        /// Let's say there's a raster, and we want to split it up in to blocks 
        /// of size bs.Width by bs.Height. That will create B blocks (where B will NOT be
        /// an integer! because the raster might not divide in to those blocks
        /// cleanly). The caller wants a specific block, and we returning the
        /// bounding box of that block WRT the parent raster.
        /// </summary>
        /// <param name="bs">Size of blocks to split the raster up in to.</param>
        /// <param name="blockIndex">Which block, 0-indexed, we want.</param>
        public PixelRange GetBlockPixelRange(BlockSize bs, int blockIndex)
        {
            GetBlockDimensions(bs, out int blocksWide, out int blocksTall);

            // Blocks are numbered row-major. Example: 4 blocks wide, index 6 is block column 2,
            // block row 1.
            int blockX = blockIndex % blocksWide;
            int blockY = blockIndex / blocksWide;

            if (blockIndex < 0 || blockY >= blocksTall)
                throw new ArgumentOutOfRangeException("blockIndex");

            // The range is not clipped, so the last block in a row or column can extend past the
            // grid.
            int left = blockX * bs.Width;
            int top = blockY * bs.Height;

            return PixelRange.FromRectangle(left, top, bs.Width, bs.Height);
        }
        public RasterDefinition GetBlockRaster(BlockSize bs, int blockIndex)
        {
            var pxRange = GetBlockPixelRange(bs, blockIndex);
            return GetRegisteredRaster(pxRange);
        }
        public bool InRange(BlockSize bs, int blockIndex)
        {
            GetBlockDimensions(bs, out int blocksWide, out int blocksTall);
            return blockIndex >= 0 && blockIndex < (blocksWide * blocksTall);
        }

        /// <summary>
        /// Determine how many blocks-wide and blocks-tall your raster is if you
        /// were to break it up in to spatial regions of size blockSize.
        /// </summary>
        /// <param name="bs">The size of the block each output BLOB is representing.</param>
        public void GetBlockDimensions(BlockSize bs, out int blocksWide, out int blocksTall)
        {
            // Ceiling division: 1000 columns in blocks of 256 gives 3 full blocks plus a partial
            // one, so 4. A zero block width or height throws DivideByZeroException.
            blocksWide = Cols / bs.Width;
            if (Cols % bs.Width > 0)
                blocksWide++;

            blocksTall = Rows / bs.Height;
            if (Rows % bs.Height > 0)
                blocksTall++;
        }
        #endregion
        #region "--------------- Block Indexing ---------------------"
        /// <summary>
        /// Groups the points by the block of bs they fall in: block index to the indexes of its
        /// points, in order. Points outside the grid go under -1.
        /// </summary>
        public Dictionary<int, List<int>> GetBlockPointMap(BlockSize bs, Memory<Point> points)
        {
            var buckets = new Dictionary<int, List<int>>();
            var span = points.Span;
            for (int i = 0; i < span.Length; i++)
            {
                int cell = CellIndexBounded(span[i]);
                int block = cell < 0 ? -1 : GetBlockIndex(bs, cell);
                if (!buckets.TryGetValue(block, out var list))
                {
                    list = new List<int>();
                    buckets[block] = list;
                }
                list.Add(i);
            }
            return buckets;
        }

        public int GetBlockIndex(BlockSize bs, int pxIdx)
        {
            return GetBlockIndex(bs, CellIndex2D(pxIdx));
        }
        public int GetBlockIndex(BlockSize bs, Pixel px)
        {
            if (!InBounds(px))
                throw new ArgumentOutOfRangeException("px");

            int blocksWide, blocksTall;
            GetBlockDimensions(bs, out blocksWide, out blocksTall);

            int blockCol = px.X / bs.Width;
            int blockRow = px.Y / bs.Height;

            return (blockRow * blocksWide) + blockCol;
        }
        public Pixel GetBlockIndex2D(BlockSize bs, Pixel px)
        {
            if (!InBounds(px))
                throw new ArgumentOutOfRangeException("px");

            int blocksWide, blocksTall;
            GetBlockDimensions(bs, out blocksWide, out blocksTall);

            int blockCol = px.X / bs.Width;
            int blockRow = px.Y / bs.Height;

            return new Pixel(blockRow, blockCol);
        }
        public PixelRange GetBlockRange(BlockSize bs, PixelRange pr)
        {
            var upperLeft = GetBlockIndex2D(bs, pr.UpperLeft);
            var lowerRight = GetBlockIndex2D(bs, pr.LowerRight);
            return new PixelRange(upperLeft, lowerRight);
        }
        #endregion

        #region "--------------- Sub-area ---------------------------"
        public Extent RangeExtent(PixelRange range)
        {
            if (range.IsNull())
                return Extent.NullExtent;

            // Rows count downward, so MinRow gives the top edge and MaxRow the bottom.
            return new Extent(
                CellMinX(range.MinCol),
                CellMaxX(range.MaxCol),
                CellMinY(range.MaxRow),
                CellMaxY(range.MinRow)
            );
        }
        public PixelRange FullRange()
        {
            // Max bounds are inclusive: Rows - 1 and Cols - 1.
            return new PixelRange(0, Rows - 1, 0, Cols - 1);
        }
        public bool IsValidRange(PixelRange pr)
        {
            return !pr.IsNull() &&
                   pr.Left >= 0 && pr.Right < Cols &&
                   pr.Top >= 0 && pr.Bottom < Rows;
        }
        #endregion
        #region "--------------- Equality ---------------------------"
        public bool EqualXY(Extent extent)
        {
            // Exact floating-point comparison, with no tolerance.
            if (MaxX == extent.MaxX && MinX == extent.MinX && MaxY == extent.MaxY && MinY == extent.MinY)
                return true;
            return false;
        }

        /// <summary>
        /// A rasterDefinition is "equal" to another if (A) they cover the exact same XY extent && (B) bot the same number ROWS and COLS
        /// </summary>
        public bool EqualRasterDefinition(RasterDefinition rast)
        {
            if (rast == null)
                return false;

            if (_rows != rast._rows || _cols != rast._cols)
                return false;

            if (MaxX != rast.MaxX || MinX != rast.MinX || MaxY != rast.MaxY || MinY != rast.MinY)
                return false;

            return true;
        }
        #endregion
        #region "--------------- Cell indexing stuff ----------------"
        public double CellMinX(int col)
        {
            var ret = MinX + (CellSize * (col));
            return ret;
        }
        public double CellCenterX(int col)
        {
            var ret = MinX + (CellSize * (col + 0.5));
            return ret;
        }
        public double CellMaxX(int col)
        {
            var ret = MinX + (CellSize * (col + 1));
            return ret;
        }
        public double CellMinY(int row)
        {
            // Row r spans from MaxY - (r + 1) * CellSize up to MaxY - r * CellSize; with MaxY 100
            // and CellSize 10, row 2 spans 70 to 80.
            var ret = (MaxY - (CellSize * (row + 1)));
            return ret;
        }
        public double CellCenterY(int row)
        {
            var ret = (MaxY - (CellSize * (row + 0.5)));
            return ret;
        }
        public double CellMaxY(int row)
        {
            var ret = (MaxY - (CellSize * (row)));
            return ret;
        }

        public Point CellCenter(int cellIndex)
        {
            CellIndex2D(cellIndex, out int r, out int c);
            return CellCenter(r, c);
        }
        public Point CellCenter(Pixel px)
        {
            return CellCenter(px.Row, px.Column);
        }
        public Point CellCenter(int row, int col)
        {
            return new Point(CellCenterX(col), CellCenterY(row));
        }
        public Extent CellExtent(Pixel px)
        {
            return CellExtent(px.Row, px.Column);
        }
        public Extent CellExtent(long cellIdx) => CellExtent(checked((int)cellIdx));
        public Extent CellExtent(int cellIdx)
        {
            // Integer division and remainder here; for non-negative indexes this matches
            // CellIndex2D.
            return CellExtent(cellIdx / _cols, cellIdx % _cols);
        }
        public Extent CellExtent(int row, int col)
        {
            return new Extent(CellMinX(col), CellMaxX(col), CellMinY(row), CellMaxY(row));
        }
        public Extent CellCenterExtent()
        {
            return new Extent(CellCenter(0), Width - CellSize, Height - CellSize);
        }
        #endregion
        #region "--------------- Transformation ---------------------"
        public RasterDefinition Clone()
        {
            // Rebuilt from corner, cell size and counts, which is exactly how every constructor
            // derives the extent.
            return new RasterDefinition(new Point(MinX, MaxY), CellSize, Rows, Cols);
        }
        public RasterDefinition Translate(double dx, double dy)
        {
            return Translate(new Vector(dx, dy));
        }
        public RasterDefinition Translate(Vector vec)
        {
            return new RasterDefinition(Extent.UpperLeft.Translate(vec), CellSize, Rows, Cols);
        }
        #endregion
        #region "--------------- Constructors based on cells --------"
        public RasterDefinition GetCellRasterDefinition(long cellIdx, int cellsPerSide) => GetCellRasterDefinition(checked((int)cellIdx), cellsPerSide);
        public RasterDefinition GetCellRasterDefinition(int cellIdx, int cellsPerSide)
        {
            //Compute the cell extent and then make a raster from that with the given number of cells
            var ext = CellExtent(cellIdx);
            // The cell is square, so the new cell size is CellSize / cellsPerSide; CellSize 30
            // with 3 per side gives 10.
            return new RasterDefinition(ext, cellsPerSide, cellsPerSide);
        }
        public RasterDefinition GetCellRasterDefinition(int row, int col, int cellsPerSide)
        {
            //Compute the cell extent and then make a raster from that with the given number of cells
            var ext = CellExtent(row, col);
            return new RasterDefinition(ext, cellsPerSide, cellsPerSide);
        }
        public RasterDefinition GetCellRasterDefinition(Pixel px, int cellsPerSide)
        {
            return GetCellRasterDefinition(px.Row, px.Column, cellsPerSide);
        }
        public RasterDefinition ExtendRaster(int radiusCells)
        {
            return ExtendRaster(radiusCells, radiusCells, radiusCells, radiusCells);
        }
        public RasterDefinition ExtendRaster(int addLeft, int addRight, int addTop, int addBottom)
        {
            // Negative counts shrink the grid. The new extent is a whole number of cells, so the
            // rows-and-cols constructor gives back the same cell size.
            return new RasterDefinition(
                new Extent(
                    MinX - (addLeft * CellSize), MaxX + (addRight * CellSize),
                    MinY - (addBottom * CellSize), MaxY + (addTop * CellSize)
                ), _rows + addTop + addBottom, _cols + addRight + addLeft
            );
        }
        #endregion
        #region "--------------- Sub-rasters and registration -------"
        public static RasterDefinition ComputeBoundingRaster(Extent targetExtent, int maxCellCount)
        {
            // A null extent gives null rather than an exception.
            if (targetExtent.IsNull())
                return null;

            double minX = targetExtent.MinX, maxX = targetExtent.MaxX, minY = targetExtent.MinY, maxY = targetExtent.MaxY;
            // A single point gets a single cell.
            if (maxX == minX && maxY == minY)
                maxCellCount = 1;

            // A zero width is widened so the aspect ratio and cell size stay finite. Nonzero
            // values are scaled by 1% around themselves, with the factors swapped for negatives so
            // min stays below max: 100 becomes 99 to 101, -100 becomes -101 to -99, and 0 becomes
            // -0.01 to 0.01.
            if (maxX == minX)
            {
                if (maxX == 0)
                {
                    maxX += 0.01;
                    minX -= 0.01;
                }
                else if (maxX > 0)
                {
                    maxX = maxX * 1.01;
                    minX = minX * 0.99;
                }
                else
                {
                    maxX = maxX * 0.99;
                    minX = minX * 1.01;
                }
            }

            if (maxY == minY)
            {
                if (maxY == 0)
                {
                    maxY += 0.01;
                    minY -= 0.01;
                }
                else if (maxY > 0)
                {
                    maxY = maxY * 1.01;
                    minY = minY * 0.99;
                }
                else
                {
                    maxY = maxY * 0.99;
                    minY = minY * 1.01;
                }
            }

            double dx = maxX - minX;
            double dy = maxY - minY;

            double aspect = (double)dx / (double)dy;

            int widthInPixels, heightInPixels;
            if (maxCellCount <= 1)
            {
                widthInPixels = 1;
                heightInPixels = 1;
                maxCellCount = 1;
            }
            else if (dy == 0)
            {
                heightInPixels = 1;
                widthInPixels = maxCellCount;
            }
            else if (dx == 0)
            {
                heightInPixels = maxCellCount;
                widthInPixels = 1;
            }
            else
            {
                //You have a constraint: widthInPixels * heightInpixels <= maxCellCount.
                //Substitute widthInPixels = 
                double cellHeight = (double)(Math.Sqrt(maxCellCount / aspect));
                // With h = sqrt(N / aspect) and w = h * aspect, w * h equals N before flooring and
                // w / h keeps the extent's aspect. Example: dx 200, dy 100, N 100 gives aspect 2,
                // h 7.07 and w 14.14, so 7 rows by 14 columns, 98 cells.
                widthInPixels = (int)Math.Floor(cellHeight * aspect);
                heightInPixels = (int)Math.Floor(cellHeight);
                if (heightInPixels == 0)
                {
                    heightInPixels = 1;
                    widthInPixels = maxCellCount;
                }
                else if (widthInPixels == 0)
                {
                    heightInPixels = maxCellCount;
                    widthInPixels = 1;
                }
            }

            // The larger size makes the grid cover both axes. In the example, max(100/7, 200/14)
            // is 14.29, and 1.01 times that is 14.43.
            double cs = Math.Max(dy / heightInPixels, dx / widthInPixels);
            cs = cs * 1.01; //Introduce some stability in to the extents we create; sometimes, when points lie exactly along
                            //borders, it's difficult to figure which half of the split it should go to!

            //Now make the raster bigger than the input thing
            //We already ensured that there are, at most, maxCellCount cells in the output... now we need to handle rounding up to
            //an integer cell count.
            double centerOfTargetX = minX + (0.5 * dx);
            double centerOfTargetY = minY + (0.5 * dy);
            // The grid is centered on the target, so it overhangs it equally on opposite sides.
            double halfDistX = 0.5 * widthInPixels * cs;
            double halfDistY = 0.5 * heightInPixels * cs;

            minX = centerOfTargetX - halfDistX;
            maxY = centerOfTargetY + halfDistY;

            // Built from a corner and a cell size, so cs is kept exactly. ComputeRasterDefinition
            // instead rebuilds from an extent.
            return new RasterDefinition(new Point(minX, maxY), cs, heightInPixels, widthInPixels);
        }

        public RasterDefinition GetRegisteredRaster(Extent ext)
        {
            return GetRegisteredRaster(ext.UpperLeft, ext.LowerRight);
        }
        /// <summary>
        /// This will reuse the CellSize from this parent raster and return a
        /// </summary>
        /// <param name="newUL"></param>
        /// <param name="newLR"></param>
        public RasterDefinition GetRegisteredRaster(Point newUL, Point newLR)
        {
            //Step 1: extend the UpperLeft to the nearest matching point

            double distUlX = (MinX - newUL.X) / CellSize;
            double distUlY = (newUL.Y - MaxY) / CellSize;

            double distLrX = (newLR.X - MaxX) / CellSize;
            double distLrY = (MinY - newLR.Y) / CellSize;

            var newRaster = this.ExtendRaster((int)Math.Ceiling(distUlX), (int)Math.Ceiling(distLrX),
                                     (int)Math.Ceiling(distUlY), (int)Math.Ceiling(distLrY));
            return newRaster;
        }
        public RasterDefinition GetRegisteredRaster(PixelRange pxRange)
        {
            if (pxRange.IsNull())
                return null;

            var minX = CellMinX(pxRange.MinCol);
            var maxX = CellMaxX(pxRange.MaxCol);
            var minY = CellMinY(pxRange.MaxRow);
            var maxY = CellMaxY(pxRange.MinRow);

            // Keeps this grid's cell size and boundaries. The range is not clipped, so the result
            // can extend beyond this grid.
            return new RasterDefinition(new Point(minX, maxY), this.CellSize, pxRange.RowCount, pxRange.ColCount);
        }
        public RasterDefinition GetSubRaster(PixelRange pxRange)
        {
            if (pxRange.IsNull())
                return null;

            // After clipping, a range wholly outside the grid becomes null, and null is returned.
            pxRange = pxRange.ClipTo(this);

            if (pxRange.IsNull())
                return null;

            var minX = CellMinX(pxRange.MinCol);
            var maxX = CellMaxX(pxRange.MaxCol);
            var minY = CellMinY(pxRange.MaxRow);
            var maxY = CellMaxY(pxRange.MinRow);

            return new RasterDefinition(new Extent(minX, maxX, minY, maxY), pxRange.RowCount, pxRange.ColCount);
        }
        public RasterDefinition GetSubRaster(Extent ext, PixelRangeOptions opt = PixelRangeOptions.PartialPixelCovered)
        {
            var pxRange = GetPixelRange(ext, opt);
            if (pxRange.IsNull())
                return null;
            return GetSubRaster(pxRange);
        }

        public List<RasterDefinition> SplitIntoTiles(int tilePixelCount)
        {
            // tilePixelCount must be positive. Tiles are listed row-major, and edge tiles are
            // clipped by GetSubRaster: 1000 columns in tiles of 256 give 4 tiles across, the last
            // one 232 wide.
            int numTilesWide = (int)Math.Ceiling((double)Cols / tilePixelCount);
            int numTilesHigh = (int)Math.Ceiling((double)Rows / tilePixelCount);

            //Split the raster up in to tiles of tilePixelCount pixels
            var ret = new List<RasterDefinition>();
            for (int r = 0; r < numTilesHigh; r++)
            {
                var top = r * tilePixelCount;
                for (int c = 0; c < numTilesWide; c++)
                {
                    var left = c * tilePixelCount;

                    ret.Add(GetSubRaster(PixelRange.FromRectangle(left, top, tilePixelCount, tilePixelCount)));
                }
            }

            return ret;
        }
        public RasterDefinition TiledRaster(int tilePixelCount)
        {
            int numTilesWide = (int)Math.Ceiling((double)Cols / tilePixelCount);
            int numTilesHigh = (int)Math.Ceiling((double)Rows / tilePixelCount);

            // Each cell of the result covers one tile, so the extent can overrun the original on
            // the right and bottom. Example: 1000 columns, CellSize 10, tiles of 256 give 4
            // columns of 2560, 10240 wide against 10000.
            double newCellSize = CellSize * tilePixelCount;

            var ret = new RasterDefinition(Extent.UpperLeft, newCellSize, numTilesHigh, numTilesWide);
            return ret;
        }

        /// <summary>
        /// The overview levels below this raster, base level left out: level i has cell size
        /// CellSize * 2^(i + 1) and the same upper-left corner, as the overview builders of
        /// ExportEngine expect. The levels stop once one fits in a single tile of
        /// Constants.DefaultTileSize cells; CreateFullPyramid goes on down to a single cell.
        /// </summary>
        public List<RasterDefinition> DefaultOverviews(OverviewBehavior behavior = OverviewBehavior.ModifyExtentAlwaysGrow)
        {
            var ret = new List<RasterDefinition>();
            int stopSize = behavior == OverviewBehavior.CreateFullPyramid ? 1 : Constants.DefaultTileSize;
            int rows = Rows, cols = Cols;
            double cellSize = CellSize;
            while (rows > stopSize || cols > stopSize)
            {
                rows = HalfCount(rows, behavior);
                cols = HalfCount(cols, behavior);
                cellSize *= 2;
                // ModifyCellsize keeps the extent: the cells stretch over it instead of doubling.
                double levelCellSize = behavior == OverviewBehavior.ModifyCellsize
                    ? Math.Max(Width / cols, Height / rows) : cellSize;
                ret.Add(new RasterDefinition(Extent.UpperLeft, levelCellSize, rows, cols));
            }
            return ret;
        }

        static int HalfCount(int count, OverviewBehavior behavior)
        {
            int half = behavior switch
            {
                OverviewBehavior.ModifyExtent => (int)Math.Round(count / 2.0, MidpointRounding.AwayFromZero),
                OverviewBehavior.ModifyExtentAlwaysShrink => count / 2,
                _ => (count + 1) / 2,
            };
            return Math.Max(1, half);
        }
        #endregion
        #region "--------------- Metadata ---------------------------"
        public RasterDefinition Transform(ISpatialTransformer transformer)
        {
            // The output is resized to at most this grid's cell count; a CellCount of -1 collapses
            // it to a single cell.
            return ComputeBoundingRaster(Extent.Transform(transformer), CellCount);
        }
        public bool TryTransform(ISpatialTransformer transformer, out RasterDefinition res)
        {
            // Any exception from the transformer, and any invalid or non-finite result, give false
            // with res null.
            try
            {
                var outExtent = Extent.Transform(transformer);
                if (!outExtent.IsValid() || !outExtent.IsFinite())
                {
                    res = null;
                    return false;
                }
                res = ComputeBoundingRaster(outExtent, CellCount);
                return true;
            }
            catch
            {
                res = null;
                return false;
            }
        }

        public bool IsCorrectSize<T>(T[] buf)
        {
            // With more than int.MaxValue cells CellCount is -1, so no array matches.
            return buf != null && buf.Length == CellCount;
        }
        public bool IsCorrectSize<T>(T[,] buf)
        {
            // Dimension 0 is rows and dimension 1 is columns.
            return buf != null && buf.GetLength(0) == Rows && buf.GetLength(1) == Cols;
        }
        #endregion
        #region "--------------- Interpolation ----------------------"
        public void GetBilinearWeights(Point ptm, ref List<int> indexes, out List<double> weights)
        {
            indexes = new List<int>();
            weights = new List<double>();

            // Points outside the grid leave both lists empty; a one-cell grid gets index 0 with
            // weight 1.
            if (!Contains(ptm))
                return;

            if (CellCount == 1)
            {
                indexes.Add(0);
                weights.Add(1.0);
                return;
            }

            var fracRow = FractionalRow(ptm.Y);
            var fracCol = FractionalCol(ptm.X);

            int lowerRow = (int)Math.Floor(fracRow);
            int lowerCol = (int)Math.Floor(fracCol);

            int cellRow1, cellRow2;
            if (fracRow - lowerRow >= 0.5) //It's in the top half! Top two cells...
            {
                cellRow1 = lowerRow;
                cellRow2 = lowerRow + 1;
            }
            else //Bottom half! Bottom two cells...
            {
                cellRow1 = lowerRow - 1;
                cellRow2 = lowerRow;
            }

            int cellCol1, cellCol2;
            if (fracCol - lowerCol >= 0.5) //Right half! Right two cells...
            {
                cellCol1 = lowerCol;
                cellCol2 = lowerCol + 1;
            }
            else //Left half! Left two cells...
            {
                cellCol1 = lowerCol - 1;
                cellCol2 = lowerCol;
            }

            //Figure out the extents of the four cell centers (assume they're all in-bounds... clip it later if they're not)
            var textTop = Top - ((0.5 + cellRow1) * CellSize);
            var textBot = Top - ((0.5 + cellRow2) * CellSize);
            var texLeft = Left + ((0.5 + cellCol1) * CellSize);
            var texRight = Left + ((0.5 + cellCol2) * CellSize);

            var quad = new Quadrilateral(new Point(texLeft, textTop), new Point(texRight, textTop), new Point(texRight, textBot), new Point(texLeft, textBot));

            quad.InterpolationWeights(ptm, out double fUpperLeft, out double fUpperRight, out double fLowerRight, out double fLowerLeft);

            //Add them (if they're in-bounds)
            if (cellRow1 >= 0 && cellRow1 < Rows)
            {
                if (cellCol1 >= 0 && cellCol1 < Cols)
                {
                    var idx = CellIndex(cellRow1, cellCol1);
                    indexes.Add(idx);
                    weights.Add(fUpperLeft);
                }
                if (cellCol2 >= 0 && cellCol2 < Cols)
                {
                    var idx = CellIndex(cellRow1, cellCol2);
                    indexes.Add(idx);
                    weights.Add(fUpperRight);
                }
            }

            if (cellRow2 >= 0 && cellRow2 < Rows)
            {
                if (cellCol1 >= 0 && cellCol1 < Cols)
                {
                    var idx = CellIndex(cellRow2, cellCol1);
                    indexes.Add(idx);
                    weights.Add(fLowerLeft);
                }
                if (cellCol2 >= 0 && cellCol2 < Cols)
                {
                    var idx = CellIndex(cellRow2, cellCol2);
                    indexes.Add(idx);
                    weights.Add(fLowerRight);
                }
            }


            // Full and empty lists are returned as is; otherwise the weights are divided by their
            // sum.
            if (indexes.Count == 0 || indexes.Count == 4)
                return;

            //If we had to chop some off... rescale the weights (they won't necessarily sum to 1)
            double sum = weights.Sum();
            for (int i = 0; i < weights.Count; i++)
                weights[i] = weights[i] / sum;
        }

        public InterpolationData InterpolationWeights(double x, double y, InterpolationMode mode)
        {
            // Points outside the grid get the default InterpolationData.
            if (!Contains(x, y))
                return new InterpolationData();

            InterpolationData ret = new InterpolationData();

            switch (mode)
            {
                case (InterpolationMode.Nearest):
                    // Nearest takes the cell containing the point with full weight.
                    ret = new InterpolationData(CellIndex(x, y), 1.0);
                    break;
                case (InterpolationMode.Linear):

                    break;
            }
            return ret;
        }

        public static double InterpolateMidsideValue(double length,
                                                    		   double f0, double fp0,
                                                                   double f1, double fp1)
        {
            // Midpoint of the cubic Hermite curve through f0 and f1 with slopes fp0 and fp1 over
            // length. Example: x squared on 0 to 2 has f0 0, fp0 0, f1 4, fp1 4 and length 2,
            // giving 2 - 1 = 1, the exact value at x = 1.
            return ((f0 + f1) * 0.5) + (length * (fp0 - fp1) * 0.125);
        }
        #endregion
        #region "--------------- Static methods ---------------------"
        public static RasterDefinition ComputeRasterDefinition(IExtent iext, int maxCellCount)
        {
            var ext = iext.Extent;
            // Note the argument order: max comes before min on each axis.
            return ComputeRasterDefinition(ext.MaxX, ext.MinX, ext.MaxY, ext.MinY, maxCellCount);
        }
        public static RasterDefinition ComputeRasterDefinition(double maxX, double minX, double maxY, double minY, int maxCellCount)
        {
            //Hold the center steady, bump out the ranges just a bit to prevent round-off error, then resolve a cell size!
            if (maxX == minX && maxY == minY)
            {
                maxCellCount = 1;
            }

            // Degenerate ranges are widened exactly as in ComputeBoundingRaster.
            if (maxX == minX)
            {
                if (maxX == 0)
                {
                    maxX += 0.01;
                    minX -= 0.01;
                }
                else if (maxX > 0)
                {
                    maxX = maxX * 1.01;
                    minX = minX * 0.99;
                }
                else
                {
                    maxX = maxX * 0.99;
                    minX = minX * 1.01;
                }
            }

            if (maxY == minY)
            {
                if (maxY == 0)
                {
                    maxY += 0.01;
                    minY -= 0.01;
                }
                else if (maxY > 0)
                {
                    maxY = maxY * 1.01;
                    minY = minY * 0.99;
                }
                else
                {
                    maxY = maxY * 0.99;
                    minY = minY * 1.01;
                }
            }

            double dx = maxX - minX;
            double dy = maxY - minY;

            double aspect = (double)dx / (double)dy;

            int widthInPixels;
            int heightInPixels;
            if (maxCellCount <= 1)
            {
                widthInPixels = 1;
                heightInPixels = 1;
                maxCellCount = 1;
            }
            else if (dy == 0)
            {
                heightInPixels = 1;
                widthInPixels = maxCellCount;
            }
            else if (dx == 0)
            {
                heightInPixels = maxCellCount;
                widthInPixels = 1;
            }
            else
            {
                //You have a constraint: widthInPixels * _imgRows <= maxCellCount.
                //Substitute widthInPixels = 
                double cellHeight = (double)(Math.Sqrt(maxCellCount / aspect));
                widthInPixels = (int)Math.Floor(cellHeight * aspect);
                heightInPixels = (int)Math.Floor(cellHeight);
                if (heightInPixels == 0)
                {
                    heightInPixels = 1;
                    widthInPixels = maxCellCount;
                }
                else if (widthInPixels == 0)
                {
                    heightInPixels = maxCellCount;
                    widthInPixels = 1;
                }
            }

            double cs = Math.Max(dy / heightInPixels, dx / widthInPixels);
            cs = cs * 1.01; //Introduce some stability in to the extents we create; sometimes, when points lie exactly along
                            //borders, it's difficult to figure which half of the split it should go to!

            //Now make the raster bigger than the input thing
            //We already ensured that there are, at most, maxCellCount cells in the output... now we need to handle rounding up to
            //an integer cell count.
            double centerOfTargetX = minX + (0.5 * dx);
            double centerOfTargetY = minY + (0.5 * dy);
            double halfDistX = 0.5 * widthInPixels * cs;
            double halfDistY = 0.5 * heightInPixels * cs;

            // Same sizing as ComputeBoundingRaster, but the rows-and-cols constructor derives the
            // cell size again from this extent rather than taking cs as is.
            maxX = centerOfTargetX + halfDistX;
            minX = centerOfTargetX - halfDistX;
            maxY = centerOfTargetY + halfDistY;
            minY = centerOfTargetY - halfDistY;

            return new RasterDefinition(new Extent(minX, maxX, minY, maxY), heightInPixels, widthInPixels);
        }
        #endregion
				
				public List<Point> GetBorderPoints()
				{
					 return Extent.GetBorderPoints();
				}

        public bool IsEquivalentTo(RasterDefinition other)
        {
            if (other == null)
                return false;

            // Exact comparisons of corner, cell size and counts, with none of the tolerance used
            // in IsRegistered.
            return Extent.UpperLeft == other.Extent.UpperLeft && CellSize == other.CellSize &&
                   Rows == other.Rows && Cols == other.Cols;
        }

        public override string ToString()
        {
            return Extent.ToString() + " (" + Rows + " rows, " + Cols + " cols)";
        }
    }
}
