/*
 * Reads and writes vector geometry, raster definitions and extents in HDF5 files through H5Reader
 * and H5Writer. Collections of features share one two-column X,Y points dataset named "<prefix>
 * Points" and a "<prefix> Info" dataset read as one row per feature, with the start index in
 * column 0 and the point count in column 1. The TryRead methods catch or screen out failures and
 * return null, while the Read methods hand both datasets to ReadJagged and let its errors through.
 * Raster definitions and extents are kept as scalar attributes whose names start with a prefix,
 * and a Tin is kept as a Points dataset plus a Connectivity dataset.
 */
using Geospatial.PairedData;
using Geospatial.Rasters;
using Geospatial.Vectors;
using H5Assist;
using System;
using System.Collections.Generic;
using Utility.DataStructures;
using Utility.Extensions;

namespace Geospatial.IO
{
    public static class HDF5VectorReader
    {
        /// <summary>
        /// This is the maximum number of rows to read in a chunk of the IndexData dataset.
        /// </summary>
        private const int MaxRowsPerChunkInfoDataset = 256;

        /// <summary>
        /// This is the maximum number of rows to read in a chunk of a points dataset.
        /// This comes from some testing of what seems to make reading and writing as fast as possible.
        /// </summary>
        private const int MaxRowsPerChunkPointDataset = 14;

        /// <summary>
        /// Caps the chunk height for an Info dataset: 10 features gives 10 rows per chunk, 1000
        /// features gives 256.
        /// </summary>
        public static int RowsPerChunkInfoDataset(int featureCount) => Math.Min(featureCount, MaxRowsPerChunkInfoDataset);

        /// <summary>
        /// Caps the chunk height for a points dataset: 5 points gives 5 rows per chunk, 100 points
        /// gives 14.
        /// </summary>
        public static int RowsPerChunkPointDataset(int pointCount) => Math.Min(pointCount, MaxRowsPerChunkPointDataset);

        /// <summary>
        /// Reads one ring from a single points dataset with no Info dataset, the layout
        /// WritePolygon writes; gives null whenever TryReadPoints does.
        /// </summary>
        public static Polygon TryReadSinglePolygon(H5Reader hr, string dataset)
        {
            var points = TryReadPoints(hr, dataset);

            if (points == null)
                return null;

            return Polygon.CreateWithBuffer(points);
        }

        /// <summary>
        /// This and the next three readers differ only in the constructor handed to
        /// TryReadPointCollectionSubtype, so they share its null-on-failure behaviour.
        /// </summary>
        public static List<PointCollection> TryReadPointCollection(H5Reader hr, string datasetPrefix)
        {
            return TryReadPointCollectionSubtype(hr, datasetPrefix, lst => new PointCollection(lst));
        }

        public static List<Polyline> TryReadPolylines(H5Reader hr, string datasetPrefix)
        {
            return TryReadPointCollectionSubtype(hr, datasetPrefix, lst => new Polyline(lst));
        }

        public static List<StationElevationProfile> TryReadProfiles(H5Reader hr, string datasetPrefix)
        {
            return TryReadPointCollectionSubtype(hr, datasetPrefix, lst => new StationElevationProfile(lst));
        }

        public static List<Polygon> TryReadPolygons(H5Reader hr, string datasetPrefix)
        {
            return TryReadPointCollectionSubtype(hr, datasetPrefix, lst => new Polygon(lst));
        }

        /// <summary>
        /// Splits one flat point list into features by the Info rows. For example, with 7 points
        /// and Info rows [0,3] and [3,4], the first feature gets points 0 to 2 and the second gets
        /// points 3 to 6. Any exception inside, such as GetRange rejecting a start and count that
        /// run past the point list, makes the whole result null rather than a partial list.
        /// </summary>
        private static List<T> TryReadPointCollectionSubtype<T>(H5Reader hr, string datasetPrefix, Func<IList<Point>, T> ConstructFrom )
        {
            try
            {
                List<Point> pl = null;
                string pointsDataset = $"{datasetPrefix} Points";
                // A "<prefix> Points" dataset wins; only when it is absent is "<prefix> Values"
                // tried, and TryReadPoints gives null if that is missing too.
                if (hr.ExistsAsDataset(pointsDataset))
                {
                    pl = TryReadPoints(hr, pointsDataset);
                }
                else
                {
                    pointsDataset = $"{datasetPrefix} Values";
                    pl = TryReadPoints(hr, pointsDataset);
                }

                if(pl == null)
                    return null;

                string infoDataset = $"{datasetPrefix} Info";
                // Points without an Info dataset give null, since there is nothing to say where
                // each feature starts.
                if (!hr.ExistsAsDataset(infoDataset))
                    return null;

                int[,] info = null;
                hr.ReadDataset(infoDataset, ref info);
                int count = info.GetLength(0);
                // Each Info row needs at least a start and a count; any further columns are
                // ignored.
                if (info.GetLength(1) < 2)
                    return null;

                var newPl = new List<T>(count);
                for (int gidx = 0; gidx < count; gidx++)
                {
                    int startIdx = info[gidx, 0];
                    int n = info[gidx, 1];

                    // GetRange copies the slice into a new list, so features do not share a list
                    // with each other or with pl.
                    newPl.Add(ConstructFrom(pl.GetRange(startIdx, n)));
                }

                return newPl;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// The point collections stored under datasetPrefix, each built by constructFrom. The points are
        /// stored as X and Y only, so the z and m lists handed to it are null.
        /// </summary>
        public static List<T> TryReadPointCollectionSubtype<T>(H5Reader hr, string datasetPrefix, Func<IList<Point>, IList<double>, IList<double>, T> constructFrom) =>
            TryReadPointCollectionSubtype(hr, datasetPrefix, pts => constructFrom(pts, null, null));

        /// <summary>TryReadPoints as an array; the points are stored as X and Y only, so z and m are null.</summary>
        public static Point[] TryReadPoints(H5Reader hr, string dataset, out double[] z, out double[] m)
        {
            z = m = null;
            return TryReadPoints(hr, dataset)?.ToArray();
        }

        /// <summary>
        /// Gives null unless the dataset exists, is two-dimensional, holds double or float values
        /// and has exactly two columns; each row then becomes one Point from columns 0 and 1.
        /// </summary>
        public static List<Point> TryReadPoints(H5Reader hr, string dataset)
        {
            if (!hr.ExistsAsDataset(dataset))
                return null;

            // The rank is checked before reading because the data is read into a two-dimensional
            // array.
            if (hr.GetDatasetNDims(dataset) != 2)
                return null;

            var type = hr.GetDatasetType(dataset);

            if (type == typeof(double))
            {
                double[,] tmp = null;
                hr.ReadDataset(dataset, ref tmp);

                int ptCount = tmp.GetLength(0);
                // The column count is only known after the whole dataset has been read, so a wrong
                // shape still costs a full read.
                if (tmp.GetLength(1) != 2)
                    return null;

                var pts = new List<Point>();
                for (int ii = 0; ii < ptCount; ii++)
                {
                    pts.Add(new Point(tmp[ii, 0], tmp[ii, 1]));
                }

                return pts;
            }
            else if (type == typeof(float))
            {
                float[,] tmp = null;
                hr.ReadDataset(dataset, ref tmp);

                int ptCount = tmp.GetLength(0);
                if (tmp.GetLength(1) != 2)
                    return null;

                var pts = new List<Point>();
                for (int ii = 0; ii < ptCount; ii++)
                {
                    pts.Add(new Point(tmp[ii, 0], tmp[ii, 1]));
                }

                return pts;
            }

            // Any other element type, such as an integer dataset, gives null.
            return null;
        }

        public static void WritePolygon(H5Writer hw, Polygon pgon, string datasetPrefix)
        {
            // Writes only the points dataset, named datasetPrefix, with no Info dataset. The result
            // reads back through TryReadSinglePolygon, not the jagged readers.
            Write(hw, pgon.Points, datasetPrefix);
        }

        /// <summary>
        /// Writes the points as an XY array under the exact dataset name given, with no suffix
        /// added.
        /// </summary>
        public static void Write(H5Writer hw, List<Point> points, string dataset)
        {
            hw.WriteArray(dataset, points.ToXYArray());
        }

        public static void Write(H5Writer hw, IArray<Point> points, string dataset)
        {
            hw.WriteArray(dataset, points.ToXYArray());
        }

        /// <summary>
        /// Writes the polygons as one jagged pair of Info and Points datasets. A null polygon
        /// counts as 0 points, and the 2 matches the two buffer slots the callback fills with X and
        /// Y for each point.
        /// </summary>
        public static void Write(H5Writer hw, IList<Polygon> polygons, string datasetPrefix)
        {
            hw.WriteJagged(InfoDataset(datasetPrefix), PointsDataset(datasetPrefix), polygons, 2,
                pl => pl?.PointCount ?? 0, (pl, ptIdx, buf) =>
                 {
                     var pt = pl.Points[ptIdx];

                     buf[0] = pt.X;
                     buf[1] = pt.Y;
                 });
        }

        /// <summary>
        /// Same jagged layout as the polygon writer, taking each point from the profile by index.
        /// </summary>
        public static void Write(H5Writer hw, IList<StationElevationProfile> profiles, string datasetPrefix)
        {
            hw.WriteJagged(InfoDataset(datasetPrefix), PointsDataset(datasetPrefix), profiles, 2,
                pl => pl?.Count ?? 0, (pl, ptIdx, buf) =>
                {
                    var pt = pl[ptIdx];

                    buf[0] = pt.X;
                    buf[1] = pt.Y;
                });
        }

        /// <summary>
        /// Same jagged layout as the polygon writer, for polylines.
        /// </summary>
        public static void Write(H5Writer hw, IList<Polyline> plines, string datasetPrefix)
        {
            hw.WriteJagged(InfoDataset(datasetPrefix), PointsDataset(datasetPrefix), plines, 2,
                pl => pl?.PointCount ?? 0, (pl, ptIdx, buf) =>
                {
                    var pt = pl.Points[ptIdx];

                    buf[0] = pt.X;
                    buf[1] = pt.Y;
                });
        }

        /// <summary>Point lists (null for an empty one) in the layout TryReadPointCollectionSubtype reads.</summary>
        public static void Write(H5Writer hw, IList<IList<Point>> pointLists, string datasetPrefix)
        {
            // A null point list counts as 0 points, as with the other jagged writers.
            hw.WriteJagged(InfoDataset(datasetPrefix), PointsDataset(datasetPrefix), pointLists, 2,
                pl => pl?.Count ?? 0, (pl, ptIdx, buf) =>
                {
                    buf[0] = pl[ptIdx].X;
                    buf[1] = pl[ptIdx].Y;
                });
        }

        /// <summary>
        /// ReadJagged hands the callback one array per feature, with a row per point and X and Y in
        /// columns 0 and 1; features are appended in the order the callback is called. Nothing is
        /// caught here, so read errors reach the caller.
        /// </summary>
        public static List<Polyline> ReadPolylines(H5Reader h5r, string datasetPrefix)
        {
            var items = new List<Polyline>();
            h5r.ReadJagged(InfoDataset(datasetPrefix), PointsDataset(datasetPrefix), arr =>
            {
                int nPts = arr.GetLength(0);
                var pl = new Polyline(nPts);
                for (int ptIdx = 0; ptIdx < nPts; ptIdx++)
                {
                    pl.Add(new Point(arr[ptIdx, 0], arr[ptIdx, 1]));
                }
                items.Add(pl);
            });

            return items;
        }

        /// <summary>
        /// Columns 0 and 1 are passed to Add as two separate values rather than wrapped in a Point.
        /// </summary>
        public static List<StationElevationProfile> ReadStationElevationProfiles(H5Reader h5r, string datasetPrefix)
        {
            var items = new List<StationElevationProfile>();
            h5r.ReadJagged(InfoDataset(datasetPrefix), PointsDataset(datasetPrefix), arr =>
            {
                int nPts = arr.GetLength(0);
                var pl = new StationElevationProfile(nPts);
                for (int ptIdx = 0; ptIdx < nPts; ptIdx++)
                {
                    pl.Add(arr[ptIdx, 0], arr[ptIdx, 1]);
                }
                items.Add(pl);
            });

            return items;
        }

        /// <summary>
        /// Builds polygons the same way ReadPolylines builds polylines.
        /// </summary>
        public static List<Polygon> ReadPolygons(H5Reader h5r, string datasetPrefix)
        {
            var items = new List<Polygon>();
            h5r.ReadJagged(InfoDataset(datasetPrefix), PointsDataset(datasetPrefix), arr =>
            {
                int nPts = arr.GetLength(0);
                var pl = new Polygon(nPts);
                for (int ptIdx = 0; ptIdx < nPts; ptIdx++)
                {
                    pl.Add(new Point(arr[ptIdx, 0], arr[ptIdx, 1]));
                }
                items.Add(pl);
            });

            return items;
        }

        /// <summary>
        /// Removes the Info, Parts and Points datasets under a prefix. Each one is checked first,
        /// so a missing dataset is skipped instead of passed to Delete.
        /// </summary>
        public static void DeletePolyDataset(H5Writer hw, string datasetName)
        {
            var info = InfoDataset(datasetName);
            if (hw.ExistsAsDataset(info)) hw.Delete(info);

            var parts = PartsDataset(datasetName);
            if (hw.ExistsAsDataset(parts)) hw.Delete(parts);

            var pts = PointsDataset(datasetName);
            if (hw.ExistsAsDataset(pts)) hw.Delete(pts);
        }

        private static string InfoDataset(string dsetPrefix) => dsetPrefix + " Info";

        private static string PartsDataset(string dsetPrefix) => dsetPrefix + " Parts";

        private static string PointsDataset(string dsetPrefix) => dsetPrefix + " Points";

        /// <summary>
        /// Stores the raster as five attributes on objectName; with the default prefix they are
        /// "Raster Rows", "Raster Cols", "Raster Left", "Raster Top" and "Raster Cellsize".
        /// </summary>
        public static void WriteAttribute(H5Writer hw, string objectName, RasterDefinition raster, string attributePrefix = "Raster")
        { //         *\Raster properties located in where the objects that are written are
            string rows_attribute = $"{attributePrefix} Rows";          //         *\Raster Rows           #attribute
            string cols_attribute = $"{attributePrefix} Cols";          //         *\Raster Cols           #attribute
            string left_attribute = $"{attributePrefix} Left";          //         *\Raster Left           #attribute
            string top_attribute = $"{attributePrefix} Top";            //         *\Raster Top            #attribute
            string cellsize_attribute = $"{attributePrefix} Cellsize";  //         *\Raster Cellsize       #attribute

            hw.WriteAttribute(objectName, rows_attribute, raster.Rows);
            hw.WriteAttribute(objectName, cols_attribute, raster.Cols);
            hw.WriteAttribute(objectName, left_attribute, raster.Left);
            hw.WriteAttribute(objectName, top_attribute, raster.Top);
            hw.WriteAttribute(objectName, cellsize_attribute, raster.CellSize);
        }

        /// <summary>
        /// Reads the five attributes that WriteAttribute writes and returns null at the first one
        /// that is missing. Rows and cols are read as int, the rest as double, following the types
        /// of the zero initial values.
        /// </summary>
        public static RasterDefinition TryReadRasterDefinition(H5Reader hr, string objectName, string attributePrefix = "Raster")
        { //         *\Raster properties located in where the objects that are written are
            string rows_attribute = $"{attributePrefix} Rows";          //         *\Raster Rows           #attribute
            string cols_attribute = $"{attributePrefix} Cols";          //         *\Raster Cols           #attribute
            string left_attribute = $"{attributePrefix} Left";          //         *\Raster Left           #attribute
            string top_attribute = $"{attributePrefix} Top";            //         *\Raster Top            #attribute
            string cellsize_attribute = $"{attributePrefix} Cellsize";  //         *\Raster Cellsize       #attribute

            var rows = 0;
            var cols = 0;
            var left = 0.0;
            var top = 0.0;
            var cellsize = 0.0;

            if (!hr.TryReadAttributeScalar(objectName, rows_attribute, ref rows))
                return null;

            if (!hr.TryReadAttributeScalar(objectName, cols_attribute, ref cols))
                return null;

            if (!hr.TryReadAttributeScalar(objectName, left_attribute, ref left))
                return null;

            if (!hr.TryReadAttributeScalar(objectName, top_attribute, ref top))
                return null;

            if (!hr.TryReadAttributeScalar(objectName, cellsize_attribute, ref cellsize))
                return null;

            // Left and top become the upper-left corner, followed by cellsize, rows and cols.
            return new RasterDefinition(new Point(left, top), cellsize, rows, cols);
        }

        /// <summary>
        /// Left and Right hold MinX and MaxX, and Bottom and Top hold MinY and MaxY.
        /// </summary>
        public static void WriteAttribute(H5Writer hw, string objectName, Extent extent, string attributePrefix = "Extent")
        {
            hw.WriteAttribute(objectName, $"{attributePrefix} Left", extent.MinX);
            hw.WriteAttribute(objectName, $"{attributePrefix} Right", extent.MaxX);
            hw.WriteAttribute(objectName, $"{attributePrefix} Bottom", extent.MinY);
            hw.WriteAttribute(objectName, $"{attributePrefix} Top", extent.MaxY);
        }

        /// <summary>
        /// Returns null if any of the four attributes is missing.
        /// </summary>
        public static Extent? TryReadExtent(H5Reader hr, string objectName, string attributePrefix = "Extent")
        {
            // The || chain stops at the first missing attribute, so later attributes are not read
            // once one fails.
            double left = 0, right = 0, bottom = 0, top = 0;
            if (!hr.TryReadAttributeScalar(objectName, $"{attributePrefix} Left", ref left) ||
                !hr.TryReadAttributeScalar(objectName, $"{attributePrefix} Right", ref right) ||
                !hr.TryReadAttributeScalar(objectName, $"{attributePrefix} Bottom", ref bottom) ||
                !hr.TryReadAttributeScalar(objectName, $"{attributePrefix} Top", ref top))
                return null;

            // Arguments go in left, right, bottom, top order, matching the attribute names.
            return new Extent(left, right, bottom, top);
        }

        /// <summary>
        /// Writes the TIN vertices as an XY dataset "&lt;prefix&gt; Points" and its connectivity
        /// array as "&lt;prefix&gt; Connectivity".
        /// </summary>
        public static void Write(H5Writer hw, Tin tin, string datasetPrefix)
        {
            Write(hw, tin.Points, $"{datasetPrefix} Points");
            var con = tin.GetConnectivityArray();
            hw.WriteArray($"{datasetPrefix} Connectivity", con);
        }

        public static Tin TryReadTin(H5Reader hr, string datasetPrefix)
        {
            // Missing or malformed points give null here, and the check below turns that into a
            // null Tin.
            var ptList = TryReadPoints(hr, $"{datasetPrefix} Points");

            int[,] con = null;
            hr.ReadDataset($"{datasetPrefix} Connectivity", ref con);

            // IsNullOrEmpty is an extension call, so it runs even when ptList is null; a TIN with
            // no vertices or no connectivity array is not built.
            if (ptList.IsNullOrEmpty() || con == null)
                return null;

            return new Tin(ptList, con);
        }
    }
}
