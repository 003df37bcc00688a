/*
 * Defines 2D, 3D and 4D coordinate value types behind the shared IPoint, IPoint3D and IPoint4D
 * interfaces. Point carries most of the helpers: translation, distances, vectors, box closeness
 * tests, binary streaming and operator arithmetic. Point3D and Point4D add Z and M, report them
 * through HasZ and HasM, and convert down with AsPoint2D. Point marks absence with an all-MaxValue
 * NullPoint, which is distinct from NaN coordinates (IsUndefined checks for those), and every form
 * of Point equality compares exact doubles. Each type also has three-argument SortByX and SortByY
 * routines that reorder their arguments in place.
 */
using Geospatial.Drawing;
using Geospatial.Serializer.SIO;
using System;

namespace Geospatial.Vectors
{
    /// <summary>
    /// The debugger shows each Point as "(x,y)" without quotes, using DebuggerDisplay.
    /// </summary>
    [System.Diagnostics.DebuggerDisplay("{DebuggerDisplay(),nq}")]
    public struct Point : IPoint, IPoint3D, IPoint4D, Utility.Systems.IStreamableObject
    {
        /// <summary>
        /// Public mutable fields; because Point is a struct, assigning one changes only that copy.
        /// </summary>
        public double       X, Y;
        /// <summary>
        /// Marks a missing point with double.MaxValue in both coordinates. IsNull needs an exact
        /// match, so a point with only one MaxValue coordinate is not null.
        /// </summary>
        public static readonly Point    NullPoint = new Point(double.MaxValue, double.MaxValue);
        public static readonly Point    Origin = new Point(0, 0);
        /// <summary>
        /// Reaching these setters through an IPoint reference boxes the struct, so they change the
        /// boxed copy, not the caller's original variable.
        /// </summary>
        double IPoint.X { get { return this.X; } set { this.X = value; } }
        double IPoint.Y { get { return this.Y; } set { this.Y = value; } }
        // Implicit null point handling...
        public static bool IsNull(Point pt)
        {
            // This uses operator ==, so a point with NaN coordinates never matches NullPoint;
            // IsUndefined covers that case.
            return (pt == Point.NullPoint);
        }

        public bool IsNull()
        {
            return Point.IsNull(this);
        }

        public bool IsUndefined()
        {
            // True when either coordinate is NaN, e.g. (NaN, 5). NullPoint itself is not
            // undefined.
            return double.IsNaN(X) || double.IsNaN(Y);
        }
        public override string ToString()
        {
            // Uses current-culture number formatting with no space, e.g. "1.5,2". ToString(int)
            // adds a space after the comma.
            return String.Format("{0},{1}", X, Y);
        }

        public string ToString(int digits)
        {
            // Rounds each coordinate first, so (1.23456, 7.891) with 2 digits gives "1.23, 7.89".
            return String.Format("{0}, {1}", Math.Round(X, digits), Math.Round(Y, digits));
        }

        private string DebuggerDisplay()
        {
            return String.Format("({0},{1})", X, Y);
        }
        /// <summary>
        /// Point has no Z or M. Code holding the interface should check HasZ and HasM first,
        /// because reading Z or M here throws NotSupportedException.
        /// </summary>
        bool IPoint3D.HasZ { get { return false; } }
        bool IPoint4D.HasM { get { return false; } }
        double IPoint3D.Z { get { throw new NotSupportedException(); } set { throw new NotSupportedException(); } }
        double IPoint4D.M { get { throw new NotSupportedException(); } set { throw new NotSupportedException(); } }

        //*********************************************************************

        public Extent Extent
        {
            get
            {
                // A zero-size extent at this point, built by passing X twice and then Y twice.
                return new Extent(X, X, Y, Y);
            }
        }

        public Point(Point pt)
        {
            this.X = pt.X;
            this.Y = pt.Y;
        }

        /// <summary>
        /// Takes only X and Y from the interface, so any Z or M the source carries is dropped.
        /// </summary>
        public Point(IPoint pt)
        {
            this.X = pt.X;
            this.Y = pt.Y;
        }

        /// <summary>
        /// Z is discarded; the Point4D overload below likewise drops Z and M.
        /// </summary>
        public Point(Point3D pt)
        {
            this.X = pt.X;
            this.Y = pt.Y;
        }

        public Point(Point4D pt)
        {
            this.X = pt.X;
            this.Y = pt.Y;
        }

        public Point(double x, double y)
        {
            this.X = x;
            this.Y = y;
        }

        public Point Move(Vector dist)
        {
            // Gives the same result as Translate(Vector).
            return this.Translate(dist);
        }
        public Point Translate(Vector vec)
        {
            // Adds the vector's DeltaX and DeltaY, e.g. (1,2) moved by (3,-1) gives (4,1).
            return Translate(vec.DeltaX, vec.DeltaY);
        }

        public Point Translate(double x, double y)
        {
            return new Point(this.X + x, this.Y + y);
        }

        public Point Toward(Point other, double fraction)
        {
            // Builds the vector from this point to other, passes it through Ratio with fraction,
            // and moves this point by the result.
            return this.Translate(this.To(other).Ratio(fraction));
        }

        public Point Midpoint(Point other)
        {
            // Computed as the start plus half the difference, e.g. (0,0) and (4,2) give (2,1).
            return new Point(X + (0.5 * (other.X - X)), Y + (0.5 * (other.Y - Y)));
        }

        public double DistanceTo(Point otherPoint)
        {
            double xd = X - otherPoint.X, yd = Y - otherPoint.Y;
            // Euclidean distance, e.g. (1,1) to (4,5) gives 5.
            return Math.Sqrt((xd * xd) + (yd * yd));
        }

        /// <summary>The squared distance, e.g. (0,0) to (3,4) gives 25.</summary>
        public double DistanceSquaredTo(Point otherPoint)
        {
            double xd = X - otherPoint.X, yd = Y - otherPoint.Y;
            return (xd * xd) + (yd * yd);
        }

        public double DistanceTo(IPoint otherPoint)
        {
            // Reads only X and Y from the interface, so the distance to a 3D or 4D point is
            // measured in the XY plane.
            return DistanceTo(otherPoint.X, otherPoint.Y);
        }

        public double DistanceTo(double x, double y)
        {
            double xd = X - x, yd = Y - y;
            return Math.Sqrt((xd * xd) + (yd * yd));
        }

        public static double Distance(double x1, double y1, double x2, double y2)
        {
            // Static form taking raw coordinates, with the same formula as the instance methods.
            double xd = x1 - x2, yd = y1 - y2;
            return Math.Sqrt((xd * xd) + (yd * yd));
        }

        public Vector To(Point other)
        {
            // Points from this point to other, e.g. (1,1).To((4,5)) is (3,4). This equals other -
            // this under operator -.
            return new Vector((other.X - this.X), (other.Y - this.Y));
        }

        public Vector To(double x, double y)
        {
            return new Vector(x - this.X, y - this.Y);
        }

        public bool CloseToXY(Point testPoint, double xyDistanceThreshold = 0.0)
        {
            // Tests each axis separately with a strict <, so the zone is a square, not a circle:
            // (0,0) and (0.9,0.9) are close with threshold 1, though about 1.27 apart. With the
            // default 0.0 threshold no point is close, not even an identical one.
            return (Math.Abs(X - testPoint.X) < xyDistanceThreshold && Math.Abs(Y - testPoint.Y) < xyDistanceThreshold);
        }

        public bool CloseToXY(IPoint testPoint, double xyDistanceThreshold = 0.0)
        {
            // The same square test against any IPoint, using only its X and Y.
            return (Math.Abs(X - testPoint.X) < xyDistanceThreshold && Math.Abs(Y - testPoint.Y) < xyDistanceThreshold);
        }

        /// <summary>
        /// Equalty test for X and Y, not Z,M
        /// </summary>
        /// <summary>Reads X then Y, as StreamOut writes them.</summary>
        public void StreamIn(System.IO.BinaryReader br)
        {
            // Reads two 8-byte doubles, 16 bytes in all. Changing this order or StreamOut's order
            // breaks streams already written.
            X = br.ReadDouble();
            Y = br.ReadDouble();
        }

        public void StreamOut(System.IO.BinaryWriter bw)
        {
            // BinaryWriter writes each double as 8 little-endian bytes, matching what BinaryReader
            // reads back.
            bw.Write(X);
            bw.Write(Y);
        }

        public bool EqualXY(in Point other)
        {
            // Exact comparison with no tolerance, the same as ==.
            return X == other.X && Y == other.Y;
        }

        /// <summary>
        /// Reorders three points in place so that a.X &lt;= b.X &lt;= c.X. Each case comment lists
        /// the argument positions from smallest to largest X. Cases are tried in turn, so ties land
        /// in the first matching case, and an already ordered triple is left untouched. If a
        /// compared X is NaN, every test fails and the final swap of a and c runs.
        /// </summary>
        public static void SortByX(ref Point a, ref Point b, ref Point c)
        {
            // 123
            if (a.X <= b.X && b.X <= c.X) return;
            // 132
            if (a.X <= c.X && c.X <= b.X)
            {
                Utility.MathHelpers.Swap(ref b, ref c);
                return;
            }
            // 213
            if (b.X <= a.X && a.X <= c.X)
            {
                Utility.MathHelpers.Swap(ref a, ref b);
                return;
            }
            // 231
            if (b.X <= c.X && c.X <= a.X)
            {
                // Case 231, e.g. X values 3, 1, 2: swapping a and b gives 1, 3, 2, then swapping b
                // and c gives 1, 2, 3.
                Utility.MathHelpers.Swap(ref a, ref b);
                Utility.MathHelpers.Swap(ref b, ref c);
                return;
            }
            // 312
            if (c.X <= a.X && a.X <= b.X)
            {
                // Case 312, e.g. X values 2, 3, 1: swapping a and b gives 3, 2, 1, then swapping a
                // and c gives 1, 2, 3.
                Utility.MathHelpers.Swap(ref a, ref b);
                Utility.MathHelpers.Swap(ref a, ref c);
                return;
            }
            // 321
            Utility.MathHelpers.Swap(ref a, ref c);
            return;
        }

        /// <summary>
        /// Uses the same case table as SortByX, comparing Y instead.
        /// </summary>
        public static void SortByY(ref Point a, ref Point b, ref Point c)
        {
            // 123
            if (a.Y <= b.Y && b.Y <= c.Y) return;
            // 132
            if (a.Y <= c.Y && c.Y <= b.Y)
            {
                Utility.MathHelpers.Swap(ref b, ref c);
                return;
            }
            // 213
            if (b.Y <= a.Y && a.Y <= c.Y)
            {
                Utility.MathHelpers.Swap(ref a, ref b);
                return;
            }
            // 231
            if (b.Y <= c.Y && c.Y <= a.Y)
            {
                Utility.MathHelpers.Swap(ref a, ref b);
                Utility.MathHelpers.Swap(ref b, ref c);
                return;
            }
            // 312
            if (c.Y <= a.Y && a.Y <= b.Y)
            {
                Utility.MathHelpers.Swap(ref a, ref b);
                Utility.MathHelpers.Swap(ref a, ref c);
                return;
            }
            // 321
            Utility.MathHelpers.Swap(ref a, ref c);
            return;
        }
        //*********************************************************************
        // Arithmetic operators
        // Scalar multiply
        public static Point operator *(Point p, double val)
        {
            // Scales both coordinates, e.g. (2,3) * 2 gives (4,6). The reversed-operand operator
            // below delegates here.
            return new Point(p.X * val, p.Y * val);
        }

        public static Point operator *(double val, Point p)
        {
            return (p * val);
        }

        public static Point operator +(Point p1, Point p2)
        {
            // Adds the coordinates as if both points were vectors from the origin.
            return new Point(p1.X + p2.X, p1.Y + p2.Y);
        }

        public static Point operator +(Point p1, Vector v1)
        {
            return new Point(p1.X + v1.DeltaX, p1.Y + v1.DeltaY);
        }

        public static Vector operator -(Point p1, Point p2)
        {
            // Gives the vector from p2 to p1, e.g. (5,5) - (2,1) gives (3,4).
            return new Vector((p1.X - p2.X), (p1.Y - p2.Y));
        }

        public static bool operator ==(Point p1, Point p2)
        {
            // Exact double comparison, so a point with a NaN coordinate is never == to itself.
            return (p1.X == p2.X && p1.Y == p2.Y);
        }

        public static bool operator !=(Point p1, Point p2)
        {
            return !(p1 == p2);
        }
        public override int GetHashCode()
        {
            // Combines the X and Y hashes by multiply-add with 17 and 31. The unchecked block lets
            // the multiply wrap instead of throwing on overflow.
            unchecked
            {
                int hash = 17;
                hash = (hash * 31) + X.GetHashCode();
                hash = (hash * 31) + Y.GetHashCode();
                return hash;
            }
        }
        public override bool Equals(object obj)
        {
            // Any other boxed type, including Point3D and Point4D, is never equal, even when X and
            // Y match.
            if (obj is Point)
            {
                Point other = (Point)obj;
                return (other.X == this.X && other.Y == this.Y);
            }
            return false;
        }
        public bool Equals(Point p)
        {
            return (p.X == this.X && p.Y == this.Y);
        }
        /// <summary>
        /// All three interface To methods return a 2D Vector from this point to pt, so pt's Z and M
        /// are ignored.
        /// </summary>
        IVector IPoint.To(IPoint pt)
        {
            return new Vector(pt.X - X, pt.Y - Y);
        }

        IVector3D IPoint3D.To(IPoint3D pt)
        {
            return new Vector(pt.X - X, pt.Y - Y);
        }

        IVector4D IPoint4D.To(IPoint4D pt)
        {
            return new Vector(pt.X - X, pt.Y - Y);
        }

        //*********************************************************************
    }

    //*****************************************************************************
    //*****************************************************************************

    [System.Diagnostics.DebuggerDisplay("{DebuggerDisplay()},nq")]
    public struct Point3D : IPoint, IPoint3D, IPoint4D
    {
        public double       X, Y, Z;
        /// <summary>
        /// Unlike Point, HasZ is true and Z can be read and written through IPoint3D; M still
        /// throws.
        /// </summary>
        double IPoint.X { get { return this.X; } set { this.X = value; } }
        double IPoint.Y { get { return this.Y; } set { this.Y = value; } }
        bool IPoint3D.HasZ { get { return true; } }
        double IPoint3D.Z { get { return this.Z; } set { this.Z = value; } }
        bool IPoint4D.HasM { get { return false; } }
        double IPoint4D.M { get { throw new NotSupportedException(); } set { throw new NotSupportedException(); } }
        /// <summary>
        /// Lifts a 2D point by adding a Z.
        /// </summary>
        public Point3D(Point xy, double z)
        {
            this.X = xy.X;
            this.Y = xy.Y;
            this.Z = z;
        }

        public Point3D(double x, double y, double z)
        {
            this.X = x;
            this.Y = y;
            this.Z = z;
        }

        public Point3D Offset(double x, double y, double z)
        {
            // Shifts all three coordinates, e.g. (1,1,1).Offset(0,2,-1) gives (1,3,0).
            return new Point3D(this.X + x, this.Y + y, this.Z + z);
        }

        public Point AsPoint2D()
        {
            // Drops Z.
            return new Point(this.X, this.Y);
        }

        public Extent Extent
        {
            get
            {
                // The extent covers XY only; Z is not represented.
                return new Extent(this.X, this.X, this.Y, this.Y);
            }
        }

        public Point3D Translate(Vector vec)
        {
            // Moves in XY only and keeps Z as it is.
            return new Point3D(this.X + vec.DeltaX, this.Y + vec.DeltaY, this.Z);
        }

        public static double Distance(double x1, double y1, double z1, double x2, double y2, double z2)
        {
            double xd = x1 - x2, yd = y1 - y2, zd = z1 - z2;
            // 3D Euclidean distance, e.g. (0,0,0) to (2,3,6) gives 7.
            return Math.Sqrt((xd * xd) + (yd * yd) + (zd * zd));
        }

        IVector IPoint.To(IPoint pt)
        {
            // The IPoint view gives a 2D Vector, ignoring Z on both points.
            return new Vector(pt.X - X, pt.Y - Y);
        }

        IVector3D IPoint3D.To(IPoint3D pt)
        {
            return new Vector3D(pt.X - X, pt.Y - Y, pt.Z - Z);
        }

        IVector4D IPoint4D.To(IPoint4D pt)
        {
            // A Vector3D is returned for the 4D interface, so any M on pt is ignored.
            return new Vector3D(pt.X - X, pt.Y - Y, pt.Z - Z);
        }

        /// <summary>
        /// Same ranking cases as Point.SortByX, moving the whole Point3D, Z included.
        /// </summary>
        public static void SortByX(ref Point3D a, ref Point3D b, ref Point3D c)
        {
            // 123
            if (a.X <= b.X && b.X <= c.X) return;
            // 132
            if (a.X <= c.X && c.X <= b.X)
            {
                Utility.MathHelpers.Swap(ref b, ref c);
                return;
            }
            // 213
            if (b.X <= a.X && a.X <= c.X)
            {
                Utility.MathHelpers.Swap(ref a, ref b);
                return;
            }
            // 231
            if (b.X <= c.X && c.X <= a.X)
            {
                Utility.MathHelpers.Swap(ref a, ref b);
                Utility.MathHelpers.Swap(ref b, ref c);
                return;
            }
            // 312
            if (c.X <= a.X && a.X <= b.X)
            {
                Utility.MathHelpers.Swap(ref a, ref b);
                Utility.MathHelpers.Swap(ref a, ref c);
                return;
            }
            // 321
            Utility.MathHelpers.Swap(ref a, ref c);
            return;
        }

        /// <summary>
        /// Same ranking cases, comparing Y.
        /// </summary>
        public static void SortByY(ref Point3D a, ref Point3D b, ref Point3D c)
        {
            // 123
            if (a.Y <= b.Y && b.Y <= c.Y) return;
            // 132
            if (a.Y <= c.Y && c.Y <= b.Y)
            {
                Utility.MathHelpers.Swap(ref b, ref c);
                return;
            }
            // 213
            if (b.Y <= a.Y && a.Y <= c.Y)
            {
                Utility.MathHelpers.Swap(ref a, ref b);
                return;
            }
            // 231
            if (b.Y <= c.Y && c.Y <= a.Y)
            {
                Utility.MathHelpers.Swap(ref a, ref b);
                Utility.MathHelpers.Swap(ref b, ref c);
                return;
            }
            // 312
            if (c.Y <= a.Y && a.Y <= b.Y)
            {
                Utility.MathHelpers.Swap(ref a, ref b);
                Utility.MathHelpers.Swap(ref a, ref c);
                return;
            }
            // 321
            Utility.MathHelpers.Swap(ref a, ref c);
            return;
        }
        public override string ToString()
        {
            // Prints as "(x,y,z)" through DebuggerDisplay.
            return DebuggerDisplay();
        }

        private string DebuggerDisplay()
        {
            return String.Format("({0},{1},{2})", X, Y, Z);
        }
    }

    //*****************************************************************************
    //*****************************************************************************

    [System.Diagnostics.DebuggerDisplay("{DebuggerDisplay(),nq}")]
    public struct Point4D : IPoint, IPoint3D, IPoint4D
    {
        public double       X, Y, Z, M;
        /// <summary>
        /// The null marker for Point4D puts MaxValue in all four parts.
        /// </summary>
        public static readonly Point4D    NullPoint = new Point4D(Double.MaxValue, Double.MaxValue, Double.MaxValue, Double.MaxValue);
        double IPoint.X { get { return this.X; } set { this.X = value; } }
        double IPoint.Y { get { return this.Y; } set { this.Y = value; } }
        bool IPoint3D.HasZ { get { return true; } }
        double IPoint3D.Z { get { return this.Z; } set { this.Z = value; } }
        bool IPoint4D.HasM { get { return true; } }
        double IPoint4D.M { get { return this.M; } set { this.M = value; } }
        /// <summary>
        /// Builds from an XY point plus separate Z and M values.
        /// </summary>
        public Point4D(Point xy, double z, double m)
        {
            this.X = xy.X;
            this.Y = xy.Y;
            this.Z = z;
            this.M = m;
        }

        public Point4D(Point3D xyz, double m)
        {
            this.X = xyz.X;
            this.Y = xyz.Y;
            this.Z = xyz.Z;
            this.M = m;
        }

        public Point4D(double x, double y, double z, double m)
        {
            this.X = x;
            this.Y = y;
            this.Z = z;
            this.M = m;
        }

        public Point4D Translate(double x, double y, double z, double m)
        {
            // Shifts all four parts, including the measure M.
            return new Point4D(this.X + x, this.Y + y, this.Z + z, this.M + m);
        }

        public Point4D Translate(Vector vec)
        {
            // Moves in XY only; Z and M stay unchanged.
            return new Point4D(this.X + vec.DeltaX, this.Y + vec.DeltaY, this.Z, this.M);
        }

        public static double Distance(double x1, double y1, double z1, double m1, double x2, double y2, double z2, double m2)
        {
            double xd = x1 - x2, yd = y1 - y2, zd = z1 - z2, md = m1 - m2;
            // Treats M as a fourth axis, e.g. (0,0,0,0) to (1,1,1,1) gives 2.
            return Math.Sqrt((xd * xd) + (yd * yd) + (zd * zd) + (md * md));
        }

        public Point AsPoint2D()
        {
            return new Point(this.X, this.Y);
        }

        public Extent Extent
        {
            get
            {
                // The extent covers XY only.
                return new Extent(this.X, this.X, this.Y, this.Y);
            }
        }

        IVector IPoint.To(IPoint pt)
        {
            // Returns a 2D Vector, ignoring Z and M.
            return new Vector(pt.X - X, pt.Y - Y);
        }

        IVector3D IPoint3D.To(IPoint3D pt)
        {
            // Returns a Vector3D, ignoring M.
            return new Vector3D(pt.X - X, pt.Y - Y, pt.Z - Z);
        }

        IVector4D IPoint4D.To(IPoint4D pt)
        {
            // The full four-part difference, including M.
            return new Vector4D(pt.X - X, pt.Y - Y, pt.Z - Z, pt.M - M);
        }

        /// <summary>
        /// Same ranking cases as Point.SortByX, moving all four parts.
        /// </summary>
        public static void SortByX(ref Point4D a, ref Point4D b, ref Point4D c)
        {
            // 123
            if (a.X <= b.X && b.X <= c.X) return;
            // 132
            if (a.X <= c.X && c.X <= b.X)
            {
                Utility.MathHelpers.Swap(ref b, ref c);
                return;
            }
            // 213
            if (b.X <= a.X && a.X <= c.X)
            {
                Utility.MathHelpers.Swap(ref a, ref b);
                return;
            }
            // 231
            if (b.X <= c.X && c.X <= a.X)
            {
                Utility.MathHelpers.Swap(ref a, ref b);
                Utility.MathHelpers.Swap(ref b, ref c);
                return;
            }
            // 312
            if (c.X <= a.X && a.X <= b.X)
            {
                Utility.MathHelpers.Swap(ref a, ref b);
                Utility.MathHelpers.Swap(ref a, ref c);
                return;
            }
            // 321
            Utility.MathHelpers.Swap(ref a, ref c);
            return;
        }

        /// <summary>
        /// Same ranking cases, comparing Y.
        /// </summary>
        public static void SortByY(ref Point4D a, ref Point4D b, ref Point4D c)
        {
            // 123
            if (a.Y <= b.Y && b.Y <= c.Y) return;
            // 132
            if (a.Y <= c.Y && c.Y <= b.Y)
            {
                Utility.MathHelpers.Swap(ref b, ref c);
                return;
            }
            // 213
            if (b.Y <= a.Y && a.Y <= c.Y)
            {
                Utility.MathHelpers.Swap(ref a, ref b);
                return;
            }
            // 231
            if (b.Y <= c.Y && c.Y <= a.Y)
            {
                Utility.MathHelpers.Swap(ref a, ref b);
                Utility.MathHelpers.Swap(ref b, ref c);
                return;
            }
            // 312
            if (c.Y <= a.Y && a.Y <= b.Y)
            {
                Utility.MathHelpers.Swap(ref a, ref b);
                Utility.MathHelpers.Swap(ref a, ref c);
                return;
            }
            // 321
            Utility.MathHelpers.Swap(ref a, ref c);
            return;
        }
        public override string ToString()
        {
            return DebuggerDisplay();
        }

        private string DebuggerDisplay()
        {
            // A NaN Z or M prints as an empty slot, e.g. (1,2,,) when both are NaN, while X and Y
            // always print as they are.
            return String.Format("({0},{1},{2},{3})", X, Y, Double.IsNaN(Z) ? "" : Z.ToString(), Double.IsNaN(M) ? "" : M.ToString());
        }
    }
}
