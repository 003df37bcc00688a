/*
 * A 2D displacement (DeltaX, DeltaY) that implements the 3D and 4D vector interfaces, reporting Z
 * and M as absent and throwing NotSupportedException if they are read. It provides length,
 * bearings, unit and perpendicular vectors, rotation, dot and cross products in both instance and
 * point-triple forms, and angle measures. Operators scale, add and divide by scalars, and ==
 * compares components exactly.
 */
using System;

namespace Geospatial.Vectors
{
    public struct Vector : IVector, IVector3D, IVector4D
    {
        /// <summary>
        /// Sentinel with both components at Double.MaxValue; IsNull uses ==, so only exactly this
        /// value counts as null.
        /// </summary>
        public static readonly Vector NullVelocity = new Vector(Double.MaxValue, Double.MaxValue);
        /// <summary>The zero vector.</summary>
        public static readonly Vector Zero = new Vector(0d, 0d);

        public double DeltaX;
        public double DeltaY;

        public bool IsNull()
        {
            return this == NullVelocity;
        }

        public double X
        {
            get { return DeltaX; }
        }

        public double Y
        {
            get { return DeltaY; }
        }

        public double Length
        {
            get { return Math.Sqrt(DeltaX * DeltaX + DeltaY * DeltaY); }
        }

        double IVector.DeltaX
        {
            get { return DeltaX; }
        }

        double IVector.DeltaY
        {
            get { return DeltaY; }
        }

        bool IVector3D.HasZ
        {
            get { return false; }
        }

        double IVector3D.DeltaZ
        {
            get { throw new NotSupportedException(); }
        }

        bool IVector4D.HasM
        {
            get { return false; }
        }

        double IVector4D.DeltaM
        {
            get { throw new NotSupportedException(); }
        }

        /// <summary>
        /// Atan2 returns (-π, π]; adding 2π to negative results gives [0, 2π) counter-clockwise
        /// from +X, so (0,-1) yields -π/2, then 3π/2.
        /// </summary>
        public double MathBearing
        {
            get
            {
                double angle = Math.Atan2(DeltaY, DeltaX);
                if (angle < 0.0) angle += 2.0 * Math.PI;
                return angle;
            }
        }

        /// <summary>
        /// Converts the math angle to compass degrees, clockwise from +Y. For (1,0), 0° becomes 360
        /// + 90 = 450 and wraps to 90. For (0,1), 90° becomes 360 and wraps to 0.
        /// </summary>
        public double Direction
        {
            get
            {
                double angle = MathBearing;
                // The divisor is π/180 rounded, so results can differ from an exact conversion in
                // the last digits.
                angle /= 0.01745329252; //convert to degrees
                angle = (360.0 - angle) + 90.0; //convert to compass
                if (angle < 0.0) { angle += 360.0; }
                if (angle >= 360.0) { angle -= 360.0; }
                return angle;
            }
        }

        public Vector(double dx, double dy)
        {
            DeltaX = dx;
            DeltaY = dy;
        }

        /// <summary>
        /// Points from pA to pB, so pB minus pA.
        /// </summary>
        public Vector(Point pA, Point pB)
        {
            DeltaX = (pB.X - pA.X);
            DeltaY = (pB.Y - pA.Y);
        }


        /// <summary>
        /// Gets the unit vector for this vector.
        /// </summary>
        /// <returns></returns>
        public Vector UnitVector()
        {
            double dx, dy;
            double len = Length;
            // A zero-length vector returns the zero vector instead of dividing by zero; ScaleTo
            // relies on this to keep zero as zero.
            if (len > 0)
            {
                dx = DeltaX / len;
                dy = DeltaY / len;
            }
            else
            {
                dx = 0;
                dy = 0;
            }
            return new Vector(dx, dy);
        }

        public Vector Ratio(double factor)
        {
            return new Vector(DeltaX * factor, DeltaY * factor);
        }

        public Vector Negate()
        {
            return new Vector(-DeltaX, -DeltaY);
        }

        /// <summary>The opposite vector, as Negate.</summary>
        public Vector Reverse()
        {
            return Negate();
        }

        public double Dot(Vector other)
        {
            return (this.DeltaX * other.DeltaX) + (this.DeltaY * other.DeltaY);
        }

        /// <summary>
        /// aka "Cross dot Up"
        /// </summary>
        /// <param name="other"></param>
        /// <returns></returns>
        public bool IsCrossProductPositive(Vector other)
        {
            return CrossProduct(other) > 0;
        }

        /// <summary>
        /// aka "ForwardsOrBackwards", assumes vectors are both derived from a common point.
        /// </summary>
        /// <param name="other"></param>
        /// <returns></returns>
        public bool IsSameDirection(Vector other)
        {
            return Dot(other) > 0;
        }

        /// <summary>
        /// Z component of the 3D cross product: positive when other lies counter-clockwise of this;
        /// (1,0) crossed with (0,1) gives 1.
        /// </summary>
        public double CrossProduct(Vector other)
        {
            return (this.DeltaX * other.DeltaY) - (this.DeltaY * other.DeltaX);
        }

        public static double CrossProduct(IPoint a, IPoint b, IPoint c)
        {
            return CrossProduct(a.X, a.Y, b.X, b.Y, c.X, c.Y);
        }

        public static double CrossProduct<T>(T a, T b, T c) where T : struct,IPoint
        {
            return CrossProduct(a.X, a.Y, b.X, b.Y, c.X, c.Y);
        }

        /// <summary>
        /// Cross product of a→b and a→c: positive when c lies left of a→b, a counter-clockwise
        /// turn. With a = (0,0), b = (1,0) and c = (0,1) it gives 1; zero means the three points
        /// are collinear.
        /// </summary>
        public static double CrossProduct(Point a, Point b, Point c)
        {
            return ((b.X - a.X) * (c.Y - a.Y)) - ((b.Y - a.Y) * (c.X - a.X));
        }

        public static double CrossProduct(ref Point a, ref Point b, ref Point c)
        {
            return ((b.X - a.X) * (c.Y - a.Y)) - ((b.Y - a.Y) * (c.X - a.X));
        }

        public static double CrossProduct(double ax, double ay, double bx, double by, double cx, double cy)
        {
            return ((bx - ax) * (cy - ay)) - ((by - ay) * (cx - ax));
        }

        public static double CrossProduct_DeltaX(double dx, double by, double cy) { return dx * (by - cy); }

        /// <summary>
        /// Returns degrees in (-180, 180]. The sin and cos terms are the cross and dot products,
        /// whose shared length factor cancels inside Atan2, so no normalizing is needed; (1,0) to
        /// (0,1) gives 90.
        /// </summary>
        public static double AngleBetween(Vector vector1, Vector vector2)
        {
            double sin = vector1.DeltaX * vector2.DeltaY - vector2.DeltaX * vector1.DeltaY;
            double cos = vector1.DeltaX * vector2.DeltaX + vector1.DeltaY * vector2.DeltaY;

            return Math.Atan2(sin, cos) * (180 / Math.PI);
        }

        /// <summary>
        /// Signed angle in radians in (-π, π], positive when vector2 lies counter-clockwise of
        /// vector1.
        /// </summary>
        public static double AngleBetweenRads(Vector vector1, Vector vector2)
        {
            double sin = vector1.DeltaX * vector2.DeltaY - vector2.DeltaX * vector1.DeltaY;
            double cos = vector1.DeltaX * vector2.DeltaX + vector1.DeltaY * vector2.DeltaY;
            return Math.Atan2(sin, cos);
        }

        /// <summary>Signed angle in degrees from this vector to other, counter-clockwise positive.</summary>
        public double AngleBetween(Vector other) { return AngleBetween(this, other); }

        /// <summary>Signed angle in radians from this vector to other, counter-clockwise positive.</summary>
        public double AngleBetweenRads(Vector other) { return AngleBetweenRads(this, other); }

        /// <summary>This vector turned counter-clockwise by the given angle in radians.</summary>
        public Vector Rotate(double radians)
        {
            double cos = Math.Cos(radians), sin = Math.Sin(radians);
            // Standard 2x2 rotation: (1,0) rotated by π/2 gives (0,1), up to rounding.
            return new Vector(DeltaX * cos - DeltaY * sin, DeltaX * sin + DeltaY * cos);
        }

        /// <summary>A vector in the same direction with the given length (zero stays zero).</summary>
        public Vector ScaleTo(double length)
        {
            return UnitVector().Ratio(length);
        }

        /// <summary>
        /// Unsigned angle at a between rays a→b and a→c, in radians [0, π], from the arccosine of
        /// the normalized dot product. When b equals c it returns 0 directly. If a coincides with b
        /// or c, the denominator is zero and the result is NaN.
        /// </summary>
        public static double AngleBetween(Point a, Point b, Point c)
        {
            if (b.EqualXY(c)) { return 0; } //avoid divide by zero errors below

            double n1, n2, n3;
            n1 = b.X - a.X;
            n2 = b.Y - a.Y;
            n3 = c.X - a.X;
            double n4 = c.Y - a.Y;
            double n5 = n1 * n3 + n2 * n4;
            double sqrt1 = Math.Pow((n1 * n1 + n2 * n2), 0.5);
            double sqrt2 = Math.Pow((n3 * n3 + n4 * n4), 0.5);
            double angle = Math.Acos(n5 / (sqrt1 * sqrt2));
            if (angle < 0.0d) angle = angle + Math.PI;
            return angle;
        }

        /// <summary>
        /// Dot product of a→b and a→c: positive when the angle at a is acute, zero when it is a
        /// right angle.
        /// </summary>
        public static double DotProduct(Point a, Point b, Point c)
        {
            double n1, n2, n3;
            n1 = b.X - a.X;
            n2 = b.Y - a.Y;
            n3 = c.X - a.X;
            double n4 = c.Y - a.Y;
            return n1 * n3 + n2 * n4;
        }

        /// <summary>
        /// Vector is always returned normalized.
        /// </summary>
        /// <param name="clockwise"></param>
        /// <returns></returns>
        /// <summary>The clockwise perpendicular: outward from a counter-clockwise ring's sides.</summary>
        public Vector Perpendicular() { return Perpendicular(true); }

        /// <summary>
        /// Turns 90° and normalizes: clockwise gives (dy, -dx), so (1,0) becomes (0,-1);
        /// counter-clockwise gives (-dy, dx), so (1,0) becomes (0,1). A zero vector yields NaN
        /// components, since Normalize divides by a zero length.
        /// </summary>
        public Vector Perpendicular(bool clockwise)
        {
            if (clockwise)
            {
                var result = new Vector(this.DeltaY, -this.DeltaX);
                result.Normalize();
                return result;
            }
            else //counter-clockwise
            {
                var result = new Vector(-this.DeltaY, this.DeltaX);
                result.Normalize();
                return result;
            }
        }

        /// <summary>
        /// Changes this struct in place and, unlike UnitVector, has no zero-length guard, so a zero
        /// vector becomes NaN, NaN.
        /// </summary>
        public void Normalize()
        {
            var len = Length;
            this.DeltaX = DeltaX / len;
            this.DeltaY = DeltaY / len;
        }

        #region Operators

        /// <summary>
        /// Components are compared with exact ==, so vectors holding NaN never compare equal, even
        /// to themselves.
        /// </summary>
        public static bool operator ==(Vector v1, Vector v2)
        {
            if (v1.Equals(null) && v2.Equals(null)) { return true; }
            if (v1.Equals(null)) { return false; }
            if (v2.Equals(null)) { return false; }
            if (v1.DeltaX == v2.DeltaX && v1.DeltaY == v2.DeltaY) return true;
            return false;
        }

        public static bool operator !=(Vector v1, Vector v2)
        {
            return !(v1 == v2);
        }

        /// <summary>
        /// The float factor is widened to double before multiplying.
        /// </summary>
        public static Vector operator *(Vector v, float val)
        {
            return new Vector(v.DeltaX * val, v.DeltaY * val);
        }

        public static Vector operator *(float val, Vector v)
        {
            return v * val;
        }

        public static Vector operator *(Vector v, double val)
        {
            return new Vector(v.DeltaX * val, v.DeltaY * val);
        }

        public static Vector operator *(double val, Vector v)
        {
            return v * val;
        }

        public static Vector operator +(Vector v1, Vector v2)
        {
            return new Vector(v1.DeltaX + v2.DeltaX, v1.DeltaY + v2.DeltaY);
        }

        public static Vector operator /(Vector v, float val)
        {
            return new Vector(v.DeltaX / val, v.DeltaY / val);
        }

        /// <summary>
        /// Dividing by zero follows double arithmetic, giving infinities or NaN rather than an
        /// exception.
        /// </summary>
        public static Vector operator /(Vector v, double val)
        {
            return new Vector(v.DeltaX / val, v.DeltaY / val);
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        /// <summary>
        /// Delegates to ValueType.Equals, which compares the fields of another Vector, while ==
        /// compares DeltaX and DeltaY directly.
        /// </summary>
        public override bool Equals(Object obj)
        {
            return base.Equals(obj);
        }
        #endregion
    }
}
