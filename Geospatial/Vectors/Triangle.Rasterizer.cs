/*
 * Computes the barycentric weights of a point relative to the triangle and turns weights back into
 * a location. The instance and point overloads all forward to the static coordinate version, which
 * Contains also uses for its range test.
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
        #region Barycentric Interpolation and Containment

        /// <summary>
        /// See http://en.wikipedia.org/wiki/barycentric_coordinates_(mathematics)
        /// </summary>
        public void InterpolationWeights( Point pt, out double lambda0, out double lambda1, out double lambda2 )
        {
            InterpolationWeights( pt.X, pt.Y, out lambda0, out lambda1, out lambda2 );
        }


        /// <summary>
        /// See http://en.wikipedia.org/wiki/Barycentric_coordinate_system_(mathematics)
        /// </summary>
        public void InterpolationWeights( double px, double py, out double lambda0, out double lambda1, out double lambda2 )
        {
            InterpolationWeights( 
                PointA.X, PointA.Y, PointB.X, PointB.Y, PointC.X, PointC.Y, px, py, out lambda0, out lambda1, out lambda2 
                );
        }


        public static void InterpolationWeights( Point pt0, Point pt1, Point pt2, double px, double py, out double lambda0, out double lambda1, out double lambda2 )
        {
            InterpolationWeights( pt0.X, pt0.Y, pt1.X, pt1.Y, pt2.X, pt2.Y, px, py, out lambda0, out lambda1, out lambda2 );
        }


        /// <summary>
        /// Solves for the weights with Cramer's rule. dd is twice the triangle's area up to sign,
        /// and aa and bb are the same determinant with the point put in place of pt0 and pt1.
        /// lambda2 follows from the weights adding to 1. Example: pt0 (0,0), pt1 (2,0), pt2 (0,2)
        /// and point (0.5,0.5) give dd 4, aa 2, bb 1, so the weights are 0.5, 0.25, 0.25.
        /// </summary>
        public static void InterpolationWeights( 
            double pt0X, double pt0Y, double pt1X, 
            double pt1Y, double pt2X, double pt2Y, 
            double px, double py, 
            out double lambda0, out double lambda1, out double lambda2 )
        {
            double dd = ( pt1Y - pt2Y ) * ( pt0X - pt2X ) + ( pt2X - pt1X ) * ( pt0Y - pt2Y );

            double aa = ( pt1Y - pt2Y ) * ( px - pt2X ) + ( pt2X - pt1X ) * ( py - pt2Y );
            double bb = ( pt2Y - pt0Y ) * ( px - pt2X ) + ( pt0X - pt2X ) * ( py - pt2Y );

            // A degenerate triangle makes dd zero, so these come out infinite or NaN.
            lambda0 = aa / dd;
            lambda1 = bb / dd;
            lambda2 = 1.0 - lambda0 - lambda1;
        }


        /// <summary>
        /// Inverse of InterpolationWeights: the weighted sum of the vertices. Example: weights 0.5,
        /// 0.25, 0.25 on (0,0),(2,0),(0,2) return (0.5,0.5).
        /// </summary>
        public Point ComputeLocation( BarycentricWeights weights )
        {
            // p = l0 * pt0 + l1 * pt1 + l2 * pt2
            return new Point(
                PointA.X * weights.Weight0 + PointB.X * weights.Weight1 + PointC.X * weights.Weight2,
                PointA.Y * weights.Weight0 + PointB.Y * weights.Weight1 + PointC.Y * weights.Weight2
                );
        }

        #endregion 
    }
}
