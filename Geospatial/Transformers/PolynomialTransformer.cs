/*
 * Fits an eight-term polynomial that maps target coordinates to source coordinates. The instance
 * members only throw NotSupportedException, so all the work is in the two static methods. Each
 * takes eight border points of the target, maps them to source space through the supplied
 * transformer and solves an 8x8 linear system with Gauss-Jordan elimination. The result is one
 * coefficient set for the source column and one for the source row. The pixel-space variant works
 * in fractional raster columns and rows, the real-world variant in raw X and Y.
 */
using System;
using System.Collections.Generic;
using Geospatial.Rasters;
using Geospatial.Vectors;
using Utility;

namespace Geospatial.Transformers
{
    public class PolynomialTransformer : ISpatialTransformer
    {
        private readonly ISpatialTransformer _transformer;
        private readonly Extent _bbox;

        public bool IsReversible
        {
            get { throw new NotSupportedException(); }
        }

        public PolynomialTransformer(ISpatialTransformer transformer, Extent bbox)
        {
            _transformer = transformer;
            _bbox = bbox;
        }

        public List<Point> Transform(IList<Point> points)
        {
            throw new NotSupportedException();
        }

        public List<Point> ReverseTransform(IList<Point> points)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Finds coefficients a0..a7 so that srcCol = a0 + a1 c + a2 r + a3 cr + a4 c² + a5 r² + a6
        /// c²r + a7 r²c, and likewise for srcRow. Here c and r are fractional column and row in the
        /// target raster. Eight points and eight unknowns make the fit pass exactly through the
        /// sampled border points.
        /// </summary>
        public static void GetTransformCoefficientsPixelSpace(
            RasterDefinition sourceRaster, RasterDefinition targetRaster,
            ISpatialTransformer targetToSourceTransformer,
            out TransformCoefficient8x8 coefCol, out TransformCoefficient8x8 coefRow)
        {
            // Only the first eight border points are used, so GetBorderPoints must return at least
            // eight. The transformer must return its points in the same order, as srcPts[i] is
            // paired with dstPts[i].
            var dstPts = targetRaster.GetBorderPoints();
            var srcPts = targetToSourceTransformer.Transform(dstPts);

            var srcCols = new double[8];
            var srcRows = new double[8];
            for (int i = 0; i <= 7; i++)
            {
                var pt = srcPts[i];
                // Converts the transformed world coordinates into fractional pixel positions of
                // the source raster; these are the values the polynomial must reproduce.
                srcCols[i] = sourceRaster.FractionalCol(pt.X);
                srcRows[i] = sourceRaster.FractionalRow(pt.Y);
            }

            double[,] matA, matB;

            matA = new double[8, 8];
            // Each row holds the eight monomials evaluated at one target point; for fC = 2 and fR
            // = 3 the row is 1, 2, 3, 6, 4, 9, 12, 18.
            for (int i = 0; i <= 7; i++)
            {
                var pt = dstPts[i];
                double fC, fR;
                fC = targetRaster.FractionalCol(pt.X);
                fR = targetRaster.FractionalRow(pt.Y);
                matA[i, 0] = 1;
                matA[i, 1] = fC;
                matA[i, 2] = fR;
                matA[i, 3] = fC * fR;
                matA[i, 4] = fC * fC;
                matA[i, 5] = fR * fR;
                matA[i, 6] = fC * fC * fR;
                matA[i, 7] = fR * fR * fC;
            }

            // Two right-hand-side columns let one elimination solve the column and row coefficient
            // sets together.
            matB = new double[8, 2];
            for (int i = 0; i <= 7; i++)
            {
                matB[i, 0] = srcCols[i];
                matB[i, 1] = srcRows[i];
            }
            // matB is read afterwards as the solution, so this call must overwrite it in place.
            // Border points that repeat or give dependent rows leave matA singular and the system
            // without a unique solution.
            Utility.MathHelpers.GaussJordan(matA, matB, false);

            // Column 0 of the solved matB holds the column coefficients and column 1 the row
            // coefficients.
            coefCol = new TransformCoefficient8x8(matB, 0);
            coefRow = new TransformCoefficient8x8(matB, 1);
        }

        /// <summary>
        /// Same fit as the pixel-space version, but it uses the target extent's border X and Y and
        /// the source X and Y directly. The coefficients therefore map world coordinates to world
        /// coordinates, with no raster involved.
        /// </summary>
        public static void GetTransformCoefficientsRealWorldSpace(
            Extent targetExtent, ISpatialTransformer targetToSourceTransformer, out TransformCoefficient8x8 coefCol, out TransformCoefficient8x8 coefRow)
        {
            var dstPts = targetExtent.GetBorderPoints();
            var srcPts = targetToSourceTransformer.Transform(dstPts);

            var srcCols = new double[8];
            var srcRows = new double[8];
            for (int i = 0; i <= 7; i++)
            {
                var pt = srcPts[i];
                srcCols[i] = pt.X;
                srcRows[i] = pt.Y;
            }

            double[,] matA, matB;

            matA = new double[8, 8];
            for (int i = 0; i <= 7; i++)
            {
                var pt = dstPts[i];
                double fC, fR;
                fC = pt.X;
                fR = pt.Y;
                matA[i, 0] = 1;
                matA[i, 1] = fC;
                matA[i, 2] = fR;
                matA[i, 3] = fC * fR;
                matA[i, 4] = fC * fC;
                matA[i, 5] = fR * fR;
                matA[i, 6] = fC * fC * fR;
                matA[i, 7] = fR * fR * fC;
            }

            matB = new double[8, 2];
            for (int i = 0; i <= 7; i++)
            {
                matB[i, 0] = srcCols[i];
                matB[i, 1] = srcRows[i];
            }
            Utility.MathHelpers.GaussJordan(matA, matB, false);

            coefCol = new TransformCoefficient8x8(matB, 0);
            coefRow = new TransformCoefficient8x8(matB, 1);
        }


    }
}
