using Geospatial.Vectors;
using System.Collections.Generic;
using System.Linq;

namespace Geospatial.GDALAssist.Vectors
{
    /// <summary>
    /// Provides useful extension methods to the Geospatial.Vectors shapes
    /// </summary>
    public static class VectorExtensions
    {
        /// <summary>
        /// Uses a reprojection utility to transform the point geometry from one projection to another.
        /// Uses the <see cref="Projector"/> class.
        /// </summary>
        /// <param name="pt">The point to transform</param>
        /// <param name="srcProj">The projection of the point.</param>
        /// <param name="destProj">The projection of the returned geometry.</param>
        /// <returns>A new point</returns>
        /// <seealso cref="Projector.TransformPoints(Projection, Projection, IList{Point})"/>
        public static Point Reproject(this Point pt, Projection srcProj, Projection destProj)
        {
            // The point is wrapped in a one-element array because the projector transforms a list
            // in place; the transformed value is read back from index 0.
            Point[] arr = new Point[] { pt };
            Projector.TransformPoints(srcProj, destProj, arr);

            return arr[0];
        }

        /// <summary>
        /// Uses a reprojection utility to transform the polygon geometry from one projection to another.
        /// Uses the <see cref="Projector"/> class.
        /// </summary>
        /// <param name="pg">The polygon to transform</param>
        /// <param name="srcProj">The projection of the polygon</param>
        /// <param name="destProj">The projection of the returned geometry.</param>
        /// <returns>A new Polygon</returns>
        /// <seealso cref="Geospatial.Vectors.Polygon" />
        /// <seealso cref="Projector.TransformPoints(Projection, Projection, double[], double[], double[])"/>
        public static Geospatial.Vectors.Polygon Reproject(this Geospatial.Vectors.Polygon pg, Projection srcProj, Projection destProj)
        {
            // Each vertex is split into separate X, Y and Z arrays, the form this projector
            // overload takes.
            int ptCount = pg.PointCount;

            double[] x = new double[ptCount];
            double[] y = new double[ptCount];
            // Z stays all zero, so any input height is dropped, and the returned polygon keeps
            // only X and Y after the transform.
            double[] z = new double[ptCount];
            for (int i = 0; i < ptCount; i++)
            {
                x[i] = pg.Points[i].X;
                y[i] = pg.Points[i].Y;
            }

            // The three arrays are transformed in place; the loop below reads the projected values
            // back out of them.
            Projector.TransformPoints(srcProj, destProj, x, y, z);

            Point[] transformedPts = new Point[ptCount];
            for (int i = 0; i < ptCount; i++)
            {
                transformedPts[i] = new Point(x[i], y[i]);
            }

            return new Polygon(transformedPts);
        }

        /// <summary>
        /// Uses a reprojection utility to transform the tin geometry from one projection to another.
        /// Uses the <see cref="ReprojectionTransformer"/> class.
        /// </summary>
        /// <param name="tin">The Tin to transform</param>
        /// <param name="srcProj">The projection of the tin</param>
        /// <param name="destProj">The projection of the returned geometry.</param>
        /// <returns>A new Tin</returns>
        /// <seealso cref="Geospatial.Vectors.Tin" />
        /// <seealso cref="ReprojectionTransformer"/>
        public static Tin Reproject(this Tin tin, Projection srcProj, Projection destProj)
        {
            // The transformer is disposed as soon as the points are converted, so it is never kept
            // between calls.
            using (ReprojectionTransformer reprojector = new ReprojectionTransformer(srcProj, destProj))
            {
                var reprojPts = reprojector.Transform(tin.Points.ToArray());

                // Only the vertices change; the triangle definition and the cleaned flag carry
                // over unchanged, so the new Tin keeps the same topology.
                return new Tin(reprojPts, tin.TriangleDefinition, tin.IsCleaned);
            }
        }

        /// <summary>
        /// Uses a reprojection utility to transform the extent from one projection to another.
        /// Uses the <see cref="Projector"/> class.
        /// </summary>
        /// <param name="ext">The Extent to transform</param>
        /// <param name="srcProj">The projection of the extent</param>
        /// <param name="destProj">The projection of the returned geometry.</param>
        /// <returns>A new extent</returns>
        /// <seealso cref="Geospatial.Vectors.Extent" />
        /// <seealso cref="Projector.GetBoundingBox(Extent, Projection, Projection, int)"/>
        public static Extent Reproject(this Extent ext, Projection srcProj, Projection destProj)
        {
            // An extent cannot be reprojected from its corners alone, because edges may bend in
            // the target projection. This density sets how many points along each edge are sampled
            // to build the new bounding box.
            int pointDensity = 6;

            return Projector.GetBoundingBox(ext, srcProj, destProj, pointDensity);
        }
    }
}
