using OSGeo.GDAL;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Utility.Extensions;
using Utility.Strings;

namespace Geospatial.GDALAssist
{
    /// <summary>
    /// The tags are the short driver names used to pick or match a format.
    /// </summary>
    public static class Drivers
    {
        /// <summary>
        /// GDAL VRT driver tag.
        /// </summary>
        public const string VRT = "VRT";

        /// <summary>
        /// GDAL TIFF driver tag.
        /// </summary>
        public const string TIFF = "GTiff";

        /// <summary>
        /// GDAL GRIB driver tag.
        /// </summary>
        public const string GRIB = "GRIB";

        /// <summary>
        /// GDAL NetCDF driver tag.
        /// </summary>
        public const string NetCDF = "NetCDF";

        public static List<Driver> AllDrivers()
        {
            // Lists drivers in registration order; if no drivers are registered yet, the list is
            // empty.
            return Enumerable.Range(0, Gdal.GetDriverCount()).Select(i => Gdal.GetDriver(i)).ToList();
        }
    }
}
