/*
 * Pairs a start point with a direction vector, which the constructor normalizes after storing it.
 */
using System;

namespace Geospatial.Vectors
{
    public struct Ray
    {
        public Point Point;
        public Vector Vector;

        public Ray(Point pt, Vector vec)
        {
            Point = pt;
            Vector = vec;
            Vector.Normalize();
        }
    }
}
