/*
 * Immutable row/column raster cell with int.MinValue in both fields as the null sentinel; X is the
 * column and Y the row. It offers row-major flattening, the eight neighbours (rows grow downward,
 * so Top is Row - 1), component-wise addition and value equality.
 */
namespace Geospatial.Rasters
{
    using System.Diagnostics;

    [DebuggerDisplay("{Y},{X}")]
    public readonly struct Pixel
    {
        public static readonly Pixel NullPixel = new Pixel(int.MinValue, int.MinValue);
        public readonly int Row;
        public readonly int Column;
        public bool IsNull() { return Row == int.MinValue && Column == int.MinValue; }
        public int X => Column;
        public int Y => Row;

        /// <summary>
        /// Public mutable multipliers for GetHashCode; changing them alters the hash of every
        /// pixel, including ones already stored in hashed collections.
        /// </summary>
        public static int HashVar1 = 6949;
        public static int HashVar2 = 10009;
        public static int HashVar3 = 10009;

        public Pixel(int r, int c)
        {
            this.Row = r;
            this.Column = c;
        }

        /// <summary>
        /// Row-major index: row 2, column 3 in a 10-column grid gives 23.
        /// </summary>
        public int To1D(int totalNumColumns)
        {
            return this.Column + this.Row * totalNumColumns;
        }

        public Pixel UpperLeft() { return new Pixel(Row - 1, Column - 1); }
        public Pixel Top() { return new Pixel(Row - 1, Column); }
        public Pixel UpperRight() { return new Pixel(Row - 1, Column + 1); }
        public Pixel Left() { return new Pixel(Row, Column - 1); }
        public Pixel Right() { return new Pixel(Row, Column + 1); }
        public Pixel LowerLeft() { return new Pixel(Row + 1, Column - 1); }
        public Pixel Bottom() { return new Pixel(Row + 1, Column); }
        public Pixel LowerRight() { return new Pixel(Row + 1, Column + 1); }

        public override bool Equals(object obj)
        {
            if (!(obj is Pixel))
            {
                return false;
            }
            return (Pixel)obj == this;
        }
        public override int GetHashCode()
        {
            return ((HashVar1 * HashVar2 + this.Column.GetHashCode()) * HashVar3) + this.Row.GetHashCode();
        }
        /// <summary>
        /// Adds row to row and column to column, so p + new Pixel(-1, 0) equals p.Top().
        /// </summary>
        public static Pixel operator +(Pixel p1, Pixel p2)
        {
            return new Pixel(p1.Y + p2.Y, p1.X + p2.X);
        }
        public static bool operator ==(Pixel p1, Pixel p2)
        {
            return p1.X == p2.X && p1.Y == p2.Y;
        }
        public static bool operator !=(Pixel p1, Pixel p2)
        {
            return !(p1 == p2);
        }
        /// <summary>
        /// Prints row before column, like the debugger display.
        /// </summary>
        public override string ToString()
        {
            return "(" + this.Y.ToString() + ", " + this.X.ToString() + ")";
        }
    }
}
