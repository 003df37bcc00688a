/*
 * Defines the immutable triangle value: three vertices stored as given. Area, perimeter ratio,
 * bounding extent and aspect ratio are recomputed from them on each access. Edges are built on
 * request as A-B, B-C and C-A, and RasterizePartialPixel rasterizes them to find each row's column
 * span.
 */
using System;
using Geospatial.Rasters;
using Utility;
using PM = Utility.MathHelpers;

namespace Geospatial.Vectors
{
    /// <summary>
    /// Triangle 
    /// </summary>
    public readonly partial struct Triangle : ITriangle<Vectors.Point>, IExtent
    {
        public readonly Point PointA;

        public readonly Point PointB;

        public readonly Point PointC;

        public double Area
        {
            get { return Triangle.ComputeArea( PointA, PointB, PointC ); }
        }

        /// <summary>
        /// Square root of the area over the perimeter: about 0.2193 for an equilateral triangle,
        /// falling towards 0 as the triangle flattens.
        /// </summary>
        public double PerimeterRatio
        {
            // Recomputes the area and all three edge lengths on every call. A flat triangle gives
            // 0, and three equal vertices give 0/0, which is NaN.
            get { return Math.Sqrt( Area ) / ( PointA.DistanceTo( PointB ) + PointB.DistanceTo( PointC ) + PointC.DistanceTo( PointA ) ); }
        }

        public Extent Extent
        {
            // Min and max of the vertex X values, then of the Y values, rebuilt on each access
            // because the struct holds only the points.
            get { return new Extent( PM.Min3( PointA.X, PointB.X, PointC.X ), PM.Max3( PointA.X, PointB.X, PointC.X ), PM.Min3( PointA.Y, PointB.Y, PointC.Y ), PM.Max3( PointA.Y, PointB.Y, PointC.Y ) ); }
        }

        public double AspectRatio
        {
            get { return ComputeAspectRatio( PointA, PointB, PointC ); }
        }

        #region ITriangle Implementation

        /// <summary>
        /// The explicit interface members return the same stored vertices.
        /// </summary>
        Point ITriangle<Point>.PointA { get { return PointA; } }

        Point ITriangle<Point>.PointB { get { return PointB; } }

        Point ITriangle<Point>.PointC { get { return PointC; } }

        public Segment Edge0 { get { return new Segment( PointA, PointB ); } }

        public Segment Edge1 { get { return new Segment( PointB, PointC ); } }

        public Segment Edge2 { get { return new Segment( PointC, PointA ); } }

        #endregion

        /// <summary>
        /// Triangle constructor.
        /// </summary>
        /// <param name="apt0">First point.</param>
        /// <param name="apt1">Second point.</param>
        /// <param name="apt2">Third point.</param>
        public Triangle( Point apt0, Point apt1, Point apt2 )
        {
            PointA = apt0;
            PointB = apt1;
            PointC = apt2;
        }

        /// <summary>
        /// Converts each IPoint through the Point constructor before storing it.
        /// </summary>
        public Triangle( IPoint apt0, IPoint apt1, IPoint apt2 )
        {
            PointA = new Point( apt0 );
            PointB = new Point( apt1 );
            PointC = new Point( apt2 );
        }

    }
}
