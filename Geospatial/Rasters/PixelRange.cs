/*
 * An immutable rectangle of pixels with inclusive row and column bounds. It supports size queries,
 * containment, overlap, intersection, clipping and buffering against a RasterDefinition, splitting
 * into strips, and row-major enumeration of every pixel it covers. A dedicated null range marks an
 * empty result: Overlaps treats it as overlapping nothing, and Intersection and ClipTo return it
 * when nothing is shared. Because bounds are inclusive, every count adds one to a span.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Linq;
using Utility;

namespace Geospatial.Rasters
{
    public readonly struct PixelRange : IEnumerable<Pixel>
    {
        /// <summary>
        /// NULLMIN is one greater than NULLMAX, so the null range has minimums above maximums:
        /// RowCount and ColCount come out as 0 and enumeration yields no pixels.
        /// </summary>
        private const int NULLMAX = int.MaxValue - 1;
        private const int NULLMIN = int.MaxValue;
        public static readonly PixelRange NullRange = new PixelRange(NULLMIN, NULLMAX, NULLMIN, NULLMAX);
        public readonly int MinRow;
        public readonly int MaxRow;
        public readonly int MinCol;
        public readonly int MaxCol;

        public bool IsNull()
        {
            return IsNull(this);
        }
        public static bool IsNull(PixelRange pr)
        {
            return pr.MinRow == NULLMIN && pr.MinCol == NULLMIN && pr.MaxRow == NULLMAX && pr.MaxCol == NULLMAX;
        }
      
        public Pixel UpperLeft { get { return new Pixel(MinRow, MinCol); } }
        public Pixel UpperRight { get { return new Pixel(MinRow, MaxCol); } }
        public Pixel LowerLeft { get { return new Pixel(MaxRow, MinCol); } }
        public Pixel LowerRight { get { return new Pixel(MaxRow, MaxCol); } }

        public int Left { get { return MinCol; } }
        public int Right { get { return MaxCol; } }
        public int Top { get { return MinRow; } }
        public int Bottom { get { return MaxRow; } }

        public int RowCount { get { return MaxRow - MinRow + 1; } }
        public int ColCount { get { return MaxCol - MinCol + 1; } }
        /// <summary>
        /// Returns -1 when the count does not fit in an int, e.g. 50000 by 50000 gives 2.5 billion,
        /// so callers needing large counts read CellCountLong.
        /// </summary>
        public int CellCount {
            get
            {
                long ct = CellCountLong;
                if (ct > int.MaxValue)
                    return -1;
                return (int)ct;
            }
        }
        public long CellCountLong
        {
            get 
            { 
                // Both factors are widened to long before multiplying so that the product cannot
                // overflow int.
                return (long)RowCount * (long)ColCount; 
            }

        }
        public int Width { get { return ColCount; } }
        public int Height { get { return RowCount; } }
        public bool InRange(int row, int col)
        {
            return row >= MinRow && row <= MaxRow &&
                col >= MinCol && col <= MaxCol;
        }

        public bool InRange(Pixel px)
        {
            return InRange(px.Row, px.Column);
        }

        /// <summary>
        /// True only when the range covers the raster exactly, from row and column 0 through Rows-1
        /// and Cols-1.
        /// </summary>
        public bool IsFullRange(RasterDefinition def)
        {
            return MinRow == 0 && MinCol == 0 && MaxRow == def.Rows - 1 && MaxCol == def.Cols - 1;
        }

        /// <summary>
        /// Converts a width and height into inclusive bounds: left 10, top 5, width 4, height 3
        /// gives rows 5..7 and columns 10..13.
        /// </summary>
        public static PixelRange FromRectangle(int left, int top, int width, int height)
        {
            return new PixelRange(top, top + height - 1, left, left + width - 1);
        }
        public PixelRange(int minRow, int maxRow, int minCol, int maxCol)
        {
            MinRow = minRow;
            MaxRow = maxRow;
            MinCol = minCol;
            MaxCol = maxCol;
        }
        /// <summary>
        /// Takes row bounds from the pixels' Y and column bounds from their X.
        /// </summary>
        public PixelRange(Pixel ul, Pixel lr)
        {
            MinRow = ul.Y;
            MaxRow = lr.Y;
            MinCol = ul.X;
            MaxCol = lr.X;
        }
        /// <summary>
        /// Grows the range outward on all four sides with no limit, so bounds can go negative or
        /// past the raster; BufferConstrained clamps instead.
        /// </summary>
        public PixelRange Buffer(int numPixels)
        {
            return new PixelRange(MinRow - numPixels, MaxRow + numPixels, MinCol - numPixels, MaxCol + numPixels);
        }

        /// <summary>
        /// A null range overlaps nothing, not even another null range. Otherwise two ranges overlap
        /// unless one lies wholly above, below, left or right of the other.
        /// </summary>
        public bool Overlaps(PixelRange other)
        {
            if (this.IsNull() || other.IsNull())
                return false;
            if (this.MinRow > other.MaxRow) return false;
            if (this.MaxRow < other.MinRow) return false;
            if (this.MinCol > other.MaxCol) return false;
            if (this.MaxCol < other.MinCol) return false;
            return true;
        }

        /// <summary>
        /// Clamps the bounds to the raster's 0..Rows-1 and 0..Cols-1, returning NullRange when the
        /// range lies entirely outside the raster.
        /// </summary>
        public PixelRange ClipTo(RasterDefinition rdef)
        {
            if (this.Overlaps(rdef.FullRange()))
            {
                int minRow = Math.Max(0, MinRow);
                int minCol = Math.Max(0, MinCol);
                int maxRow = Math.Min(rdef.Rows - 1, MaxRow);
                int maxCol = Math.Min(rdef.Cols - 1, MaxCol);
                return new PixelRange(minRow, maxRow, minCol, maxCol);
            }
            return PixelRange.NullRange;
        }

        /// <summary>
        /// Takes the larger minimum and smaller maximum on each axis; the overlap check first
        /// guarantees the result is not inverted.
        /// </summary>
        public PixelRange Intersection(PixelRange other)
        {
            if (!this.Overlaps(other))
                return NullRange;
            var minCol = Math.Max(this.MinCol, other.MinCol);
            var maxCol = Math.Min(this.MaxCol, other.MaxCol);
            var minRow = Math.Max(this.MinRow, other.MinRow);
            var maxRow = Math.Min(this.MaxRow, other.MaxRow);

            return new PixelRange(minRow, maxRow, minCol, maxCol);
        }

        /// <summary>
        /// Splits into full-height vertical strips of ColCount / divisions columns each, with the
        /// last strip taking any remainder: columns 0..9 in 3 divisions give 0..2, 3..5 and 6..9. A
        /// divisions value of 0 throws DivideByZeroException.
        /// </summary>
        public List<PixelRange> SplitIntoColumns(int divisions)
        {
            List<PixelRange> ret = new List<PixelRange>(divisions);
            if (divisions == 1)
            {
                ret.Add(this);
                return ret;
            }
            var colsPerDiv = this.ColCount / divisions;
            for (int i = 0; i < divisions - 1; i++)
            {
                var minCol = MinCol + i * colsPerDiv;
                var maxCol = MinCol + (i + 1) * colsPerDiv - 1;
                ret.Add(new PixelRange(MinRow, MaxRow, minCol, maxCol));
            }
            // The final strip starts right after the previous strip and runs to this range's right
            // edge, so no column is lost to integer division.
            var lastRange = ret.Last();
            ret.Add(new PixelRange(MinRow, MaxRow, lastRange.Right + 1, Right));
            return ret;
        }

        /// <summary>
        /// Same scheme across rows: rows 0..6 in 2 divisions give rows 0..2 and 3..6, with the
        /// remainder in the last strip.
        /// </summary>
        public List<PixelRange> SplitIntoRows(int divisions)
        {
            List<PixelRange> ret = new List<PixelRange>(divisions);
            if (divisions == 1)
            {
                ret.Add(this);
                return ret;
            }
            var rowsPerDiv = this.RowCount / divisions;

            for (int i = 0; i < divisions - 1; i++)
            {
                var minRow = MinRow + i * rowsPerDiv;
                var maxRow = MinRow + (i + 1) * rowsPerDiv - 1;
                ret.Add(new PixelRange(minRow, maxRow, MinCol, MaxCol));
            }
            var lastRange = ret.Last();
            ret.Add(new PixelRange(lastRange.Bottom + 1, Bottom, MinCol, MaxCol));
            return ret;
        }

        /// <summary>
        /// Buffers like Buffer but keeps the bounds within row 0..Rows-1 and column 0..Cols-1 of
        /// the constraint.
        /// </summary>
        public PixelRange BufferConstrained(int numPixels, RasterDefinition constraint)
        {
            return new PixelRange(
                Math.Max(MinRow - numPixels, 0),
                Math.Min(MaxRow + numPixels, constraint.Rows - 1),
                Math.Max(MinCol - numPixels, 0),
                Math.Min(MaxCol + numPixels, constraint.Cols - 1));
        }

        #region IEnumerable
        public IEnumerator<Pixel> GetEnumerator()
        {
            return EnumerateInternal();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return EnumerateInternal();
        }
        /// <summary>
        /// Yields pixels lazily, row by row and left to right within each row.
        /// </summary>
        private IEnumerator<Pixel> EnumerateInternal()
        {
            for (int i = MinRow; i <= MaxRow; i++)
            {
                for (int j = MinCol; j <= MaxCol; j++)
                {
                    yield return new Pixel(i, j);
                }
            }
        }
        #endregion


        #region Equals/Equality
        /// <summary>
        /// Equality is field by field over the four bounds.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (!(obj is PixelRange))
                return false;
            var lhs = (PixelRange)obj;
            return this.MinRow == lhs.MinRow &&
                this.MaxRow == lhs.MaxRow &&
                this.MinCol == lhs.MinCol &&
                this.MaxCol == lhs.MaxCol;
        }

        public override int GetHashCode()
        {

            return ((((unchecked(-1896930968 * -1521134295) + MinRow.GetHashCode()) * -1521134295 + MaxRow.GetHashCode()) * -1521134295 + MinCol.GetHashCode()) * -1521134295 + MaxCol.GetHashCode());
        }
        public static bool operator ==(PixelRange lhs, PixelRange rhs)
        {
            // Two null ranges compare equal; otherwise all four bounds must match.
            if (lhs.IsNull() && rhs.IsNull())
                return true;
            return (lhs.MinCol == rhs.MinCol && lhs.MaxCol == rhs.MaxCol && lhs.MinRow == rhs.MinRow && lhs.MaxRow == rhs.MaxRow);
        }

        public static bool operator !=(PixelRange lhs, PixelRange rhs)
        {
            return !(lhs == rhs);
        }
        #endregion
    }
}
