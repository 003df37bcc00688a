/*
 * Geometric helpers for triangles: degeneracy tests, aspect ratio, a point-in-triangle test, area,
 * longest edge, centroid, polygon conversion and circumcircle. Instance members forward to static
 * overloads that take the vertices directly, so loose points and stored triangles share one
 * calculation.
 */
using System;
using System.Linq;
using Geospatial.Rasters;
using PM = Utility.MathHelpers;

namespace Geospatial.Vectors
{
    /// <summary>
    /// Triangle 
    /// </summary>
    public readonly partial struct Triangle : ITriangle<Vectors.Point>
    {
        public bool IsColinear()
        {
            return IsColinear( PointA, PointB, PointC );
        }

        /// <summary>
        /// Reports only the cases where all three vertices share a Y or all share an X. Slanted
        /// collinear points such as (0,0),(1,1),(2,2) return false.
        /// </summary>
        public static bool IsColinear( Point p0, Point p1, Point p2 )
        {
            if ( p0.Y == p1.Y && p1.Y == p2.Y ) return true;
            if ( p0.X == p1.X && p1.X == p2.X ) return true;
            return false;
        }

        public static bool IsColinear( Point3D p0, Point3D p1, Point3D p2 )
        {
            if ( p0.Y == p1.Y && p1.Y == p2.Y ) return true;
            if ( p0.X == p1.X && p1.X == p2.X ) return true;
            return false;
        }


        public static bool IsColinear( Point4D p0, Point4D p1, Point4D p2 )
        {
            if ( p0.Y == p1.Y && p1.Y == p2.Y ) return true;
            if ( p0.X == p1.X && p1.X == p2.X ) return true;
            return false;
        }

        /// <summary>
        /// Ratio of the longest edge to the distance from the opposite vertex to that edge. When
        /// lengths tie, the else branch uses edge p2-p0. Example: (0,0),(4,0),(2,1) picks edge
        /// p0-p1 of length 4 with p2 at distance 1, giving 4. A zero distance returns
        /// Double.MaxValue.
        /// </summary>
        public static double ComputeAspectRatio( Point p0, Point p1, Point p2 )
        {
            double d0 = p0.DistanceTo( p1 );
            double d1 = p1.DistanceTo( p2 );
            double d2 = p2.DistanceTo( p0 );

            Point opp;
            Segment edge;
            if ( d0 > d1 && d0 > d2 ) // OPP is p2
            {
                opp = p2;
                edge = new Segment( p0, p1 );
            }
            else if ( d1 > d0 && d1 > d2 ) // OPP is p0
            {
                opp = p0;
                edge = new Segment( p1, p2 );
            }
            else
            {
                opp = p1;
                edge = new Segment( p2, p0 ); 
            }

            double distToLine = edge.DistanceToPoint( opp );
            if ( distToLine == 0 ) return Double.MaxValue;
            return edge.Length / distToLine;
        }


        /// <summary>
        /// Solves pTarget = pA + t(pB - pA) + s(pC - pA) by dotting with both edge vectors and
        /// inverting the 2x2 system. The strict comparisons make points on an edge or vertex return
        /// false. Example: A (0,0), B (1,0), C (0,1) and target (0.25,0.25) give t = s = 0.25,
        /// whose sum 0.5 is below 1, so the target is inside.
        /// </summary>
        public static bool PointInTriangle( Point pTarget, Point pA, Point pB, Point pC )
        {
            Vector v1 = new Vector( pA, pB ); // within triangle, find t from (pa + t*(pb-pa))
            Vector v2 = new Vector( pA, pC ); // find s in (pa + s*(pc-pa))
            Vector v3 = new Vector( pA, pTarget );
            double dot11 = v1.Dot( v1 );
            double dot12 = v1.Dot( v2 );
            double dot13 = v1.Dot( v3 );
            double dot22 = v2.Dot( v2 );
            double dot23 = v2.Dot( v3 );
            double invDenom = 1.0 / ( dot11 * dot22 - dot12 * dot12 );
            double t = ( dot22 * dot13 - dot12 * dot23 ) * invDenom;
            double s = ( dot11 * dot23 - dot12 * dot13 ) * invDenom;
            return ( ( t > 0.0 ) && ( s > 0.0 ) && ( t + s < 1.0 ) );
        }

        public static double ComputeArea( Point a, Point b, Point c )
        {
            return ComputeArea( a.X, a.Y, b.X, b.Y, c.X, c.Y );
        }

        /// <summary>
        /// Half the absolute value of Vector.CrossProduct, so the area is never negative whatever
        /// the winding.
        /// </summary>
        public static double ComputeArea( double ax, double ay, double bx, double by, double cx, double cy )
        {
            return Math.Abs( Vector.CrossProduct( ax, ay, bx, by, cx, cy ) ) * 0.5;
        }


        /// <summary>
        /// Computes the length of longest edge of the triangle.
        /// </summary>
        public double MaxEdgeLength()
        {
            return Triangle.MaxEdgeLength( PointA, PointB, PointC );
        }

        public static double MaxEdgeLength( Point pt0, Point pt1, Point pt2 )
        {
            double d0 = pt0.DistanceTo( pt1 );
            double d1 = pt1.DistanceTo( pt2 );
            double d2 = pt2.DistanceTo( pt0 );

            return PM.Max3( d0, d1, d2 );
        }

        /// <summary>
        /// Same as the Point overload, measured with Point.Distance on any IPoint implementation.
        /// </summary>
        public static double MaxEdgeLength( IPoint pt0, IPoint pt1, IPoint pt2)
        {
            double d0 = Point.Distance( pt0.X, pt0.Y, pt1.X, pt1.Y );
            double d1 = Point.Distance( pt1.X, pt1.Y, pt2.X, pt2.Y );
            double d2 = Point.Distance( pt2.X, pt2.Y, pt0.X, pt0.Y );

            return PM.Max3( d0, d1, d2 );
        }

        public Polygon AsPolygon()
        {
            return new Polygon( new Point[] { PointA, PointB, PointC } );
        }  

        public Point Centroid()
        {
            return Triangle.Centroid( PointA, PointB, PointC );
        }

        /// <summary>
        /// Arithmetic mean of the vertices; for example (0,0),(3,0),(0,3) gives (1,1).
        /// </summary>
        public static Point Centroid( Point pt0, Point pt1, Point pt2 )
        {
            double x = ( pt0.X + pt1.X + pt2.X ) / 3.0;
            double y = ( pt0.Y + pt1.Y + pt2.Y ) / 3.0;
            return new Point( x, y );
        }




        public Circle CircumCircle()
        {
            return ComputeCircumCircle( PointA, PointB, PointC );
        }

        public Point CircumCircleCenter()
        {
            return CircumCircle().Center;
        }

        /// <summary>
        /// Returns the triangle's circumcircle.
        /// </summary>
        public static Circle ComputeCircumCircle( Point A, Point B, Point C )
        {
            var center = Circle.ComputeCenter( A, B, C );
            var radius = A.DistanceTo( center );
            return new Circle( center, radius );
        }


        /// <summary>
        /// Same for IPoint vertices, measuring the radius with Point.Distance.
        /// </summary>
        public static Circle ComputeCircumCircle( IPoint A, IPoint B, IPoint C )
        {
            var center = Circle.ComputeCenter( A, B, C );
            var radius = Point.Distance( A.X, A.Y, center.X, center.Y );
            return new Circle( center, radius );
        }
    }
}
