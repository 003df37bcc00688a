using OSGeo.GDAL;
using OSGeo.OSR;
using System;
using System.Collections.Generic;
using Geospatial.Vectors;

namespace Geospatial.GDALAssist
{
    /// <summary>
    /// Contains all static projection transforms, and extent projection functions.
    /// </summary>
    public static class Projector
    {
        /// <summary>
        /// Transforms List of Assist Vectors.Points from source projection to destination projection.
        /// </summary>
        /// <param name="SourceProjection">Source Projection.</param>
        /// <param name="DestinationProjection">Destination Projection.</param>
        /// <param name="points">List of Points. This object will be immediately transformed.</param>
        public static void TransformPoints(Projection SourceProjection, Projection DestinationProjection, 
            IList<Point> points)
        {
            GDALSetup.EnsureInitialized();
            SpatialReference source = SourceProjection.GetSRS();
            SpatialReference target = DestinationProjection.GetSRS();
            using (CoordinateTransformation t = new CoordinateTransformation(source, target))
            {
                int count = points.Count;
                double[] x = new double[count], y = new double[count], z = new double[count];
                for (int i = 0; i < count; i++)
                {
                    x[i] = points[i].X;
                    y[i] = points[i].Y;
                    z[i] = 0;
                }
                // 3d transform to include a z value for a flat surface
                // Geometry failure occurs otherwise for NAD835 because it's a 3d datum
                t.TransformPoints(count, x, y, z);
                for (int i = 0; i < count; i++)
                {
                    // Each point is replaced with a new two-dimensional Point; the transformed Z
                    // and any other data the old instance carried are dropped.
                    points[i] = new Point(x[i], y[i]);
                }
            }
        }

        /// <summary>
        /// Transform tll of coordinates from source projection to destination projection.
        /// </summary>
        /// <param name="SourceProjection">Source Projection</param>
        /// <param name="DestinationProjection">Destination Projection</param>
        /// <param name="x">x coordinates (will be immediately transformed)</param>
        /// <param name="y">y coordinates (will be immediately transformed)</param>
        /// <param name="z">z coordinates (will be immediately transformed)</param>
        public static void TransformPoints(Projection SourceProjection, Projection DestinationProjection, 
            double[] x, double[] y, double[] z)
        {
            GDALSetup.EnsureInitialized();
            SpatialReference source = SourceProjection.GetSRS();
            SpatialReference target = DestinationProjection.GetSRS();
            using (CoordinateTransformation t = new CoordinateTransformation(source, target))
            {
                // Arrays are changed in place. y and z must each hold at least x.Length values,
                // and z cannot be omitted.
                t.TransformPoints(x.Length, x, y, z);
            }
        }

        /// <summary>
        /// Transform tll of coordinates from source projection to destination projection.
        /// </summary>
        /// <param name="SourceProjection">Source Projection.</param>
        /// <param name="DestinationProjection">Destination Projection.</param>
        /// <param name="PtsXY">x,y interleaved points [X1,Y1,X2,Y2...] (will be immediately transformed).</param>
        public static void TransformPoints(Projection SourceProjection, Projection DestinationProjection, double[] PtsXY)
        {
            GDALSetup.EnsureInitialized();
            // An odd length throws before any transform object is built. Z is transformed from
            // zero but never written back.
            if (PtsXY.Length % 2 != 0) throw new Exception("PtsXY must contain an even number of points in the form [X1,Y1,X2,Y2,X3,Y3...]");
            SpatialReference source = SourceProjection.GetSRS();
            SpatialReference target = DestinationProjection.GetSRS();

            using (CoordinateTransformation t = new CoordinateTransformation(source, target))
            {
                double[] x = new double[PtsXY.Length / 2], y = new double[PtsXY.Length / 2], z = new double[PtsXY.Length / 2];
                for (int i = 0; i < x.Length; i++)
                {
                    x[i] = PtsXY[2 * i]; y[i] = PtsXY[2 * i + 1]; z[i] = 0;
                }
                // 3d transform to include a z value for a flat surface
                // Geometry failure occurs otherwise for NAD835 because it's a 3d datum
                t.TransformPoints(x.Length, x, y, z);
                for (int i = 0; i < x.Length; i++)
                {
                    PtsXY[2 * i] = x[i]; PtsXY[2 * i + 1] = y[i];
                }
            }
        }

        /// <summary>
        /// Get the projected extent of an extent, such as a dataset's extent which has been tranformed into another
        /// projection. This extent is NOT the actual corners of a transformed dataset, which
        /// might be slightly skewed. This is just minmax.
        /// </summary>
        /// <param name="ext">Input extent.</param>
        /// <param name="fromProj">Source projection.</param>
        /// <param name="toProj">Transformed projection.</param>
        /// <param name="edgeDivisor">Number of points per extent edge.</param>
        public static Extent GetBoundingBox(Extent ext, Projection fromProj, Projection toProj, int edgeDivisor = 6)
        {
            // Only sampled edge points are transformed, so a curved edge that bulges between
            // samples can extend past the returned box. The default of 6 samples 24 points.
            Point[] testPoints = GetEdgeDivisorPoints(ext, edgeDivisor);
            TransformPoints(fromProj, toProj, testPoints);
            // The extremes start at opposite limits, so the first point always replaces them.
            double minX = double.MaxValue;
            double maxY = double.MinValue;
            double maxX = double.MinValue;
            double minY = double.MaxValue;
            for (int i = 0; i < testPoints.Length; i++)
            {
                if (testPoints[i].X > maxX) maxX = testPoints[i].X;
                if (testPoints[i].X < minX) minX = testPoints[i].X;
                if (testPoints[i].Y > maxY) maxY = testPoints[i].Y;
                if (testPoints[i].Y < minY) minY = testPoints[i].Y;
            }
            return new Geospatial.Vectors.Extent(minX, maxX, minY, maxY);
        }

        /// <summary>
        /// Get the projected extent of an extent, such as a dataset's extent which has been transformed into another
        /// projection. This extent is NOT the actual corners of a transformed dataset, which
        /// might be slightly skewed. This is just minmax.
        /// </summary>
        /// <param name="ext">Input extent.</param>
        /// <param name="fromProj">Source projection.</param>
        /// <param name="toProj">Transformed projection.</param>
        /// <param name="inputCellSize">Original cell size.</param>
        /// <param name="outputCellSizeParity">Aspect ratio of the dataset after transformation (x/y+inverted)</param>
        /// <param name="edgeDivisor">Number of points per extent edge.</param>
        public static Extent GetBoundingBox(Extent ext, Projection fromProj, Projection toProj,
            double inputCellSize, out double outputCellSizeParity, int edgeDivisor = 6)
        {
            Point[] testPoints = GetEdgeDivisorPoints(ext, edgeDivisor);
            // Input cell counts are taken before the transform, for example width 1000 with cell
            // 10 gives 100 columns.
            int xC = (int)Math.Round(ext.Width / inputCellSize);
            int yC = (int)Math.Round(ext.Height / inputCellSize);
            TransformPoints(fromProj, toProj, testPoints);
            double minX = double.MaxValue;
            double maxY = double.MinValue;
            double maxX = double.MinValue;
            double minY = double.MaxValue;
            for (int i = 0; i < testPoints.Length; i++)
            {
                if (testPoints[i].X > maxX) maxX = testPoints[i].X;
                if (testPoints[i].X < minX) minX = testPoints[i].X;
                if (testPoints[i].Y > maxY) maxY = testPoints[i].Y;
                if (testPoints[i].Y < minY) minY = testPoints[i].Y;
            }
            Geospatial.Vectors.Extent newExt = new Geospatial.Vectors.Extent(minX, maxX, minY, maxY);
            double xTop = ext.Width;
            double xBottom = ext.Width;
            double yLeft = ext.Height;
            double yRight = ext.Height;
            double xTopd = 0, xBottomd = 0, yLeftd = 0, yRightd = 0;
            // Each edge length is summed from its start corner to the start of the next edge. On
            // the left edge the last segment wraps back to point 0, the upper left corner.
            for (int i = 0; i < edgeDivisor; i++)
            {
                xTopd += testPoints[i].DistanceTo(testPoints[i + 1]);
                yRightd += testPoints[i + edgeDivisor].DistanceTo(testPoints[i + edgeDivisor + 1]);
                xBottomd += testPoints[i + 2 * edgeDivisor].DistanceTo(testPoints[i + 2 * edgeDivisor + 1]);
                if ((i + 3 * edgeDivisor) != (testPoints.Length - 1)) 
                    yLeftd += testPoints[i + 3 * edgeDivisor].DistanceTo(testPoints[i + 3 * edgeDivisor + 1]);
                else 
                    yLeftd += testPoints[i + 3 * edgeDivisor].DistanceTo(testPoints[0]);
            }
            // Each ratio compares a transformed edge length with its original length. The most
            // stretched edge sets the output cell size: a top edge of 980 over 100 columns gives
            // 9.8.
            double xTopPar = xTopd / xTop;
            double yRightPar = yRightd / yRight;
            double xBottomPar = xBottomd / xBottom;
            double yLeftPar = yLeftd / yLeft;
            double maxParity = Math.Max(Math.Max(xTopPar, yRightPar), Math.Max(xBottomPar, yLeftPar));
            // The maximum is matched by exact equality, so when several edges tie, the first in
            // the order top, right, bottom, left wins.
            if (maxParity == xTopPar) outputCellSizeParity = xTopd / xC;
            else if (maxParity == yRightPar) outputCellSizeParity = yRightd / yC;
            else if (maxParity == xBottomPar) outputCellSizeParity = xBottomd / xC;
            else outputCellSizeParity = yLeftd / yC;
            return newExt;
        }

        /// <summary>
        /// Gets an equally seperated set of points along the edge of an extent, including corner points. 
        /// Used to test how an irregular raster dataset would fit inside a regular extent.
        /// </summary>
        /// <param name="ext">Input extent.</param>
        /// <param name="edgeDivisor">Number of subdivisions alogn each edge to insert.</param>
        /// <returns>Interleaved points array of all points along extent edge.</returns>
        private static Point[] GetEdgeDivisorPoints(Extent ext, int edgeDivisor)
        {
            // The points run clockwise from upper left: top, right, bottom, left. Each edge holds
            // its start corner but not its end corner, which starts the next edge. With
            // edgeDivisor 2 on a 0 to 10 square, the top edge gives (0,10) and (5,10), for 8
            // points in all. edgeDivisor must be at least 1.
            Point[] allpoints = new Point[edgeDivisor * 4]; // Equally seperated points in the form [X1,Y1,X2,Y2,X3,Y3..<order of NESW>]
            for (int i = 0; i < edgeDivisor; i++)
            {
                // Each point is a linear blend of the two corners of its edge, weighted (n - i)/n
                // and i/n.
                allpoints[i] = new Point(((ext.UpperLeft.X * (edgeDivisor - i) / edgeDivisor) + (ext.UpperRight.X * i / edgeDivisor)), ((ext.UpperLeft.Y * (edgeDivisor - i) / edgeDivisor) + (ext.UpperRight.Y * i / edgeDivisor)));
                allpoints[edgeDivisor + i] = new Point(((ext.UpperRight.X * (edgeDivisor - i) / edgeDivisor) + (ext.LowerRight.X * i / edgeDivisor)), ((ext.UpperRight.Y * (edgeDivisor - i) / edgeDivisor) + (ext.LowerRight.Y * i / edgeDivisor)));
                allpoints[2 * edgeDivisor + i] = new Point(((ext.LowerRight.X * (edgeDivisor - i) / edgeDivisor) + (ext.LowerLeft.X * i / edgeDivisor)), ((ext.LowerRight.Y * (edgeDivisor - i) / edgeDivisor) + (ext.LowerLeft.Y * i / edgeDivisor)));
                allpoints[3 * edgeDivisor + i] = new Point(((ext.LowerLeft.X * (edgeDivisor - i) / edgeDivisor) + (ext.UpperLeft.X * i / edgeDivisor)), ((ext.LowerLeft.Y * (edgeDivisor - i) / edgeDivisor) + (ext.UpperLeft.Y * i / edgeDivisor)));
            }
            return allpoints;
        }

        /// <summary>
        /// Gets corners of a raster dataset.
        /// </summary>
        /// <param name="ds">GDAL Dataset.</param>
        /// <returns>Extent of dataset. Could instead be used as the four corners of a raster dataset.</returns>
        internal static Extent GetCorners(Dataset ds)
        {
            // Upper Left corner.
            Point ul = GetCoordinate(ds, 0, 0);
            // Lower right corner.
            Point lr = GetCoordinate(ds, ds.RasterXSize, ds.RasterYSize);
            // Pixel (RasterXSize, RasterYSize) is the outer corner of the last cell. Treating ul
            // as the maximum Y and lr as the minimum Y assumes a north-up raster with a negative
            // pixel height.
            return new Extent(ul.X, lr.X, lr.Y, ul.Y);
        }

        /// <summary>
        /// Returns coordinates on the ground for a pixel location in a dataset.
        /// </summary>
        /// <param name="ds">GDAL Dataset.</param>
        /// <param name="xPixel">x pixel location.</param>
        /// <param name="yPixel">y pixel location.</param>
        /// <returns>Coordinates of the pixel location.</returns>
        private static Point GetCoordinate(Dataset ds, double xPixel, double yPixel)
        {
            double[] geoTransform = new double[6];
            ds.GetGeoTransform(geoTransform);
            // This applies the GDAL affine transform: with {1000, 10, 0, 5000, 0, -10}, pixel (2,
            // 3) maps to (1020, 4970).
            double xOnGround = geoTransform[0] + geoTransform[1] * xPixel + geoTransform[2] * yPixel;
            double yOnGround = geoTransform[3] + geoTransform[4] * xPixel + geoTransform[5] * yPixel;
            return new Point(xOnGround, yOnGround);
        }
    }
}
