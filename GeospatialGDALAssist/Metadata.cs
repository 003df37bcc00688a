using OSGeo.GDAL;
using OSGeo.OSR;
using System;
using System.Linq;
using System.Threading;

namespace Geospatial.GDALAssist
{
    /// <summary>
    /// Used to extract information about a raster from its header.
    /// </summary>
    public static class Metadata
    {

        /// <summary>
        /// Returns the StdOut and StdErr strings when running gdalinfo on a file. Useful for debugging.
        /// </summary>
        /// <param name="Filename">File name with path.</param>
        /// <param name="StdOut">Stanard output returned from gdalinfo.</param>
        /// <param name="StdErr">Standard error returned from gdalinfo.</param>
        public static void GetFileDebugInfo(string Filename, out string StdOut, out string StdErr)
        {
            // The path is wrapped in double quotes so a path containing spaces reaches gdalinfo as
            // one argument.
            Executables.GdalInfo("\"" + Filename + "\"", out StdOut, out StdErr);
        }

        /// <summary>
        /// Returns an array of strings, where each string represents the long name of one GDAL raster format.
        /// </summary>
        /// <returns>String array of all GDAL raster drivers.</returns>
        public static string[] GetGDALFormats()
        {
            string StdOut = "", StdErr = "";
            // The leading space keeps the flag separate from whatever the executable wrapper puts
            // before it.
            Executables.GdalInfo(" --formats", out StdOut, out StdErr);
            // Lines are expected to be separated by CRLF; blank lines are dropped.
            var result = StdOut.Split(new string[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries).ToList();
            // The first line of the formats listing is a header, not a driver, so it is removed
            // before returning.
            result.RemoveAt(0);
            for (int i = 0; i < result.Count; i++)
            {
                result[i] = result[i].Trim();
            }
            return result.ToArray();
        }

        /// <summary>
        /// Get the gdal driver name for a raster.
        /// </summary>
        /// <param name="Filename">Full path to file name.</param>
        /// <returns>Short format/driver name</returns>
        public static string GetDriverName(string Filename)
        {
            // The open result is checked for null because GDAL may return null instead of throwing
            // when it cannot read the file.
            Dataset ds = Gdal.Open(Filename, Access.GA_ReadOnly);
            if (ds == null) { throw new Exception("Cannot open " + Filename); }
            Driver dr = ds.GetDriver();
            // The dataset is disposed before throwing so the file is not left open on this error
            // path.
            if (dr == null) { ds.Dispose(); throw new Exception("Cannot identify driver for " + Filename); }
            var name = dr.ShortName;
            dr.Dispose();
            ds.Dispose();
            return name;
        }

        /// <summary>
        /// Get the units for horizontal position.
        /// </summary>
        /// <param name="Filename">Raster filename.</param>
        /// <returns>Units such as 'Feet,' 'Meters,' or 'Degrees'</returns>
        public static string GetLinearUnitsName(string Filename)
        {
            using (var gf = Gdal.Open(Filename, Access.GA_ReadOnly))
            {
                if (gf == null) { throw new Exception("Cannot open " + Filename); }
                // A raster with no projection gives an empty projection string, and the units then
                // come from an empty SpatialReference.
                using (SpatialReference sr = new SpatialReference(gf.GetProjectionRef()))
                {
                    return sr.GetLinearUnitsName();
                }
            }
        }

        /// <summary>
        /// Get Projection of a raster.
        /// </summary>
        /// <param name="Filename">Raster filename.</param>
        /// <returns>Projection as an Assist Projection object.</returns>
        public static Projection GetProjectionInfo(string Filename)
        {
            using (GDALRaster r = new GDALRaster(Filename))
            {
                return r.GetProjection();
            }
        }

        /// <summary>
        /// Sets the Projection of a raster.
        /// </summary>
        /// <param name="Filename">File Name.</param>
        /// <param name="Proj">Projection Object.</param>
        public static void SetProjectionInfo(string Filename, Projection Proj)
        {
            string wkt = "";
            // The WKT is exported from a clone, so the Projection's own object, which may be
            // shared through the global cache, is not touched.
            using (SpatialReference tmp = Proj.GetSRS().Clone()) tmp.ExportToWkt(out wkt, null);
            SetProjectionInfoInternal(Filename, wkt);
        }

        private static void SetProjectionInfoInternal(string Filename, string wkt)
        {
            Dataset ds = null;
            // Opening for update is tried up to 10 times, 100 ms apart, which waits about one
            // second in total for a file another handle may still hold. A failed try is assumed to
            // throw; if every try fails, ds stays null and the check below throws.
            for (int i = 0; i < 10; i++)
            {
                try
                {
                    ds = Gdal.Open(Filename, Access.GA_Update);
                    break;
                }
                catch
                {
                    Thread.Sleep(100);
                    continue;
                }
            }
            if (ds == null) throw new Exception("Cannot open " + Filename);
            ds.SetProjection(wkt);
            ds.Dispose();
        }

        /// <summary>
        /// Returns upper left (x not y) and cell sizes from a file's internal header.
        /// </summary>
        /// <param name="Filename">Raster filename.</param>
        /// <returns>6 element array with UpperLeft X, cell size x, 0, UpperLeft Y, 0, -cell size y</returns>
        public static double[] GetLocationInfo(string Filename)
        {
            Dataset ds = Gdal.Open(Filename, Access.GA_ReadOnly);
            if (ds == null) throw new Exception("Cannot open " + Filename);
            double[] outInts = new double[6];
            // The six values follow the GDAL affine order: origin X, pixel width, row rotation,
            // origin Y, column rotation, pixel height (negative for north-up).
            ds.GetGeoTransform(outInts);
            ds.Dispose();
            return outInts;
        }

        /// <summary>
        /// Sets upper left (x not y) and cell sizes for a file.
        /// </summary>
        /// <param name="Filename">Raster filename.</param>
        /// <param name="geoTransform">6 element array with UpperLeft X, cell size x, 0, UpperLeft Y, 0, -cell size y</param>
        public static void SetLocationInfo(string Filename, double[] geoTransform)
        {
            if (geoTransform.Length != 6)
                throw new Exception("Format unrecognized, need 6 double precision numbers for SetLocationInfo");
            Dataset ds = null;
            // This uses the same retry as SetProjectionInfoInternal: up to 10 update opens, 100 ms
            // apart.
            for (int i = 0; i < 10; i++)
            {
                try
                {
                    ds = Gdal.Open(Filename, Access.GA_Update);
                    break;
                }
                catch
                {
                    Thread.Sleep(100);
                    continue;
                }
            }
            if (ds == null) throw new Exception("Cannot open " + Filename);
            // An exact identity transform (origin 0,0, cell size 1, either sign of Y) is nudged so
            // the written transform does not equal that default exactly. The caller's array is
            // changed in place.
            if (geoTransform[0] == 0 && geoTransform[1] == 1 && geoTransform[2] == 0 && geoTransform[3] == 0 && geoTransform[4] == 0 && Math.Abs(geoTransform[5]) == 1)
            {
                geoTransform[0] = 0.0000000000001; // Plain Jane gdal does this when you set it up right
            }
            ds.SetGeoTransform(geoTransform);
            ds.Dispose();
        }


        /// <summary>
        /// Sets the resolution and offset of the grid.
        /// </summary>
        /// <param name="filename">Raster filename.</param>
        /// <param name="minX">Raster minx (left side)</param>
        /// <param name="maxY">Raster maxy (top)</param>
        /// <param name="cellSize">Raster cell size.</param>
        public static void SetLocationInfo(string filename, double minX, double maxY, double cellSize)
            => SetLocationInfo(filename, new double[6] { minX, cellSize, 0, maxY, 0, -cellSize });

    }

}
