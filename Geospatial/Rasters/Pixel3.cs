/*
 * An immutable plane, row and column coordinate with value equality, a sentinel null pixel and
 * component-wise addition. Equality and hashing both read all three fields, so equal pixels hash
 * alike.
 */
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;

namespace Geospatial.Rasters
{
    [DebuggerDisplay("{Y},{X}")]
    public readonly struct Pixel3 
    {
        /// <summary>
        /// The null pixel has all three components at int.MinValue, the exact combination IsNull
        /// tests for.
        /// </summary>
        public static readonly Pixel3 NullPixel = new Pixel3(int.MinValue, int.MinValue, int.MinValue);
        /// <summary>
        /// GetHashCode reads these public mutable fields on every call, so changing one changes the
        /// hash of every pixel.
        /// </summary>
        public static int HashVar1 = 6949;
        public static int HashVar2 = 10009;
        public static int HashVar3 = 10009;

        public bool IsNull()
        {
            return Row == int.MinValue && Column == int.MinValue && Plane == int.MinValue;
        }

        public readonly int Row;
        public readonly int Column;
        public readonly int Plane;
        
        public int X { get { return Column; } }
        public int Y { get { return Row; } }
        public int Z { get { return Plane; } }
        /// <summary>
        /// Arguments run plane, row, column, the same order ToString prints them in.
        /// </summary>
        public Pixel3(int z, int r, int c)
        {
            Plane = z;
            Row = r;
            Column = c;
        }

        public Pixel3(int z, Pixel px)
        {
            Plane = z;
            Row = px.Row;
            Column = px.Column;
        }

        /// <summary>
        /// Row-major index within a single plane, with Plane ignored: row 2, column 3 in a
        /// 10-column raster gives 3 + 2*10 = 23.
        /// </summary>
        public int To1D(int totalNumColumns)
        {
            return Column + (Row * totalNumColumns);
        }

        public override bool Equals(object obj)
        {
            return (obj is Pixel3) && ((Pixel3)obj) == this;
        }

        public override int GetHashCode()
        {
            return ((((HashVar1 * HashVar2 + Plane.GetHashCode()) * HashVar2 + Column.GetHashCode()) * HashVar3 + Row.GetHashCode()));
        }

        public static Pixel3 operator +(Pixel3 p1, Pixel3 p2)
        {
            return new Pixel3(p1.Z + p2.Z, p1.Y + p2.Y , p1.X + p2.X);
        }
        public static bool operator ==(Pixel3 p1, Pixel3 p2)
        {
            return (p1.X == p2.X) && (p1.Y == p2.Y) && (p1.Z == p2.Z);
        }
        public static bool operator !=(Pixel3 p1, Pixel3 p2)
        {
            return !(p1 == p2);
        }

        public override string ToString()
        {
            return "(" + Z.ToString() + ", " + Y.ToString() + ", " + X.ToString() + ")";
        }

    }
}
