using System;
using Utility.Extensions;
using Utility.Files;

namespace Geospatial.GDALAssist
{
    /// <summary>
    /// Refers to a specific dataset with a specific driver.
    /// 
    /// For example, a VRT file dataset.  
    /// Or, a band of a HDF file.
    /// </summary>
    public class DatasetIdentifier
    {
        public string Filename { get; set; }
        public string Driver { get; set; }
        public string Subdataset { get; set; }

        /// <summary>
        /// Only when both Driver and Subdataset are set does this build the
        /// DRIVER:"file":subdataset form; otherwise it is the bare filename, unquoted.
        /// </summary>
        public string ConnectionString
        {
            get
            {
                if (HasDriver && HasSubdataset)
                    return Driver + ":" + Filename.InDoubleQuotes() + ":" + Subdataset;
                else
                    return Filename;
            }
        }

        /// <summary>
        /// Wraps the filename in double quotes if there's no driver or subdataset information.
        /// This is filename or connection string ready to be inserted into 
        /// a gdal console app connection string.
        /// Guarantees there won't be an error if there's subdataset info..
        /// </summary>
        public string CLISafeConnectionString
        {
            // Bare filenames get quoted so paths with spaces survive as one argument; the driver
            // form already quotes its filename part.
            get
            {
                if (HasDriver && HasSubdataset)
                    return ConnectionString;
                else
                    return Filename.InDoubleQuotes();
            }
        }

        public bool HasDriver => !string.IsNullOrEmpty(Driver);
        public bool HasSubdataset => !string.IsNullOrEmpty(Subdataset);

        /// <summary>
        /// A dataset from this constructor has no driver or subdataset, so every connection string
        /// is just the filename.
        /// </summary>
        public DatasetIdentifier(string fn)
        {
            Filename = fn ?? throw new ArgumentNullException(nameof(fn));
        }
        /// <summary>
        /// All three parts must be non-null, but empty strings are accepted and then act as if no
        /// driver or subdataset was given.
        /// </summary>
        public DatasetIdentifier(string fn, string driver, string subds)
        {
            Filename = fn ?? throw new ArgumentNullException(nameof(fn));
            Driver = driver ?? throw new ArgumentNullException(nameof(driver));
            Subdataset = subds ?? throw new ArgumentNullException(nameof(subds));
        }

        /// <summary>
        /// Returns the filename and if a subdataset is specified, the driver and subdataset.  All are relative paths compared to the input pathRelativeBase
        /// This keeps everything portable even if the folder moves around.
        /// This really only matters for .VRT file.  It's not actually required for .NC or .HDF datasets, or really for any of the bands.
        /// </summary>
        /// <param name="pathRelativeBase"></param>
        /// <returns></returns>
        public string GetRelativeConnectionString(string pathRelativeBase)
        {
            // Only the filename is made relative; the driver and subdataset parts are copied as
            // they are.
            var relFile = FileHelpers.MakeRelativeOLD(Filename, pathRelativeBase);
            if (HasDriver && HasSubdataset)
                return Driver + ":" + relFile.InDoubleQuotes() + ":" + Subdataset;
            else
                return relFile;
        }
    }
}
