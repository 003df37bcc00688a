/*
 * Tests whether a point lies in the triangle. It gets the point's three barycentric weights from
 * InterpolationWeights and accepts the point when each weight lies within [-tolerance, 1 +
 * tolerance], so points on an edge or vertex count as inside. The point, coordinate and
 * weights-returning overloads all forward to the instance method with the default tolerance. The
 * static overload runs the same test on raw vertex coordinates.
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
    public readonly partial struct Triangle : ITriangle<Vectors.Point>
    {
        /// <summary>
        /// Slack around 0 and 1 for each weight, so a point that rounding puts a hair outside an
        /// edge still counts as contained.
        /// </summary>
        public const double DefaultTolerance = 0.000001;

        /// <summary>
        /// Checks to see if a triangle contains a point.
        /// </summary>
        /// <param name="pt">Point being examined.</param>
        public bool Contains( Point pt )
        {
            double lambda0, lambda1, lambda2;
            return Contains( pt.X, pt.Y, out lambda0, out lambda1, out lambda2, Triangle.DefaultTolerance );
        }

        public bool Contains( double x, double y )
        {
            double lambda0, lambda1, lambda2;
            return Contains( x, y, out lambda0, out lambda1, out lambda2, Triangle.DefaultTolerance );
        }

        public bool Contains( Point pt, out BarycentricWeights weights )
        {
            double l0, l1, l2;
            bool contains = Contains( pt.X, pt.Y, out l0, out l1, out l2, Triangle.DefaultTolerance );
            weights = new BarycentricWeights( l0, l1, l2 );
            return contains;
        }

        public bool Contains( double ptx, double pty, out double lambda0, out double lambda1, out double lambda2, double tolerance = DefaultTolerance )
        {
            this.InterpolationWeights( ptx, pty, out lambda0, out lambda1, out lambda2 );
            // Example: for triangle (0,0),(1,0),(0,1), point (0.5,0.5) gives weights 0, 0.5, 0.5
            // and is contained, while (1,1) gives lambda0 = -1 and fails. A degenerate triangle
            // divides by zero and yields infinite or NaN weights, so at least one comparison
            // fails.
            return ( lambda0 >= -tolerance ) && ( lambda1 >= -tolerance ) && ( lambda2 >= -tolerance ) &&
                ( lambda0 <= 1.0 + tolerance ) && ( lambda1 <= 1.0 + tolerance ) && ( lambda2 <= 1.0 + tolerance );
        }

        /// <summary>
        /// Same test without a Triangle instance, for callers that hold only vertex coordinates;
        /// the weights are still returned for interpolation.
        /// </summary>
        public static bool Contains( double pt0x, double pt0y, double pt1x, double pt1y, double pt2x, double pt2y, double ptx, double pty, out double lambda0, out double lambda1, out double lambda2, double tolerance = DefaultTolerance )
        {
            InterpolationWeights( pt0x, pt0y, pt1x, pt1y, pt2x, pt2y, ptx, pty, out lambda0, out lambda1, out lambda2 );
            return ( lambda0 >= -tolerance ) && ( lambda1 >= -tolerance ) && ( lambda2 >= -tolerance ) &&
                ( lambda0 <= 1.0 + tolerance ) && ( lambda1 <= 1.0 + tolerance ) && ( lambda2 <= 1.0 + tolerance );
        }
    }
}
