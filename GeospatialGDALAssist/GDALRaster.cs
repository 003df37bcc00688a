/*
 * Wraps one GDAL dataset and its driver to read raster bands, metadata, time stamps, statistics,
 * colour tables and projection, and adds static helpers that run GDAL command-line tools and edit
 * VRT XML directly. An instance is opened from a path or connection string, from bytes placed in a
 * GDAL in-memory virtual file, or from a managed array that is pinned and exposed through the MEM
 * driver. After that, every read goes through _srcDs using one-based band numbers. Georeferenced
 * reads work out pixel ranges from RasterDefinition geometry, fetch them through the typed
 * ReadBandInternal overloads, and resample through MemoryRaster when the requested grid differs
 * from the native one. The projection is resolved lazily and cached, and an override takes
 * priority over it. Dispose releases the dataset, the driver, the virtual file and the pin
 * together, so any pinned array has to outlive the dataset.
 */
using Geospatial.Rasters;
using Geospatial.Vectors;
using OSGeo.GDAL;
using Utility.Extensions;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Utility.Progress;
using Utility.Units;
using System.Runtime.InteropServices;
using System.Xml.Linq;

namespace Geospatial.GDALAssist
{
    public sealed class GDALRaster:IDisposable
    {
        /// <summary>
        /// Unit metadata keys that TryParseUnits tries in this order, first at dataset level and
        /// then per band. The array is public and mutable, so a change here affects every instance.
        /// </summary>
        public static string[] KnownUnitKeys = new[] { "Unit Type", "unit", "units", "GRIB_UNIT" };
        /// <summary>
        /// Keys that TryParseDataType tries in this order. The lookup is the same as for units, so
        /// the first key found at dataset level wins over any band-level value.
        /// </summary>
        public static string[] KnownDataType = new[] { "datatype", "long_name", "GRIB_ELEMENT" };
        /// <summary>
        /// The Unix epoch. GRIB timestamps are counted in seconds from it, and it is also the
        /// default origin for NetCDF time offsets when no "time#units" metadata gives another. Its
        /// DateTimeKind is unspecified.
        /// </summary>
        public static DateTime Epoch = new DateTime(1970, 1, 1, 0, 0, 0);
        /// <summary>
        /// Process-wide switch. When true, GetWarped&lt;float&gt; reprojects in managed code
        /// through RasterOperations.WarpData instead of a GDAL warped VRT. Other element types keep
        /// using GDAL regardless of this setting.
        /// </summary>
        public static bool UseMarksWarpingMethod = false;

        /// <summary>
        /// Runs GDALSetup.EnsureInitialized before the first use of the type, so every constructor
        /// and static helper can assume GDAL setup has already been attempted.
        /// </summary>
        static GDALRaster()
        {
            GDALSetup.EnsureInitialized();
        }

        public int PixelsWide { get => _srcDs.RasterXSize; }
        public int PixelsTall { get => _srcDs.RasterYSize; }
        public string Filename { get; private set; }
        public string DriverShortName { get => _srcDrv.ShortName; }
        public string DriverLongName { get => _srcDrv.LongName; }

        /// <summary>
        /// Opens read-only without throwing. GDAL exceptions are switched off so a failed open
        /// returns null instead of raising, and they are switched back on at every exit, including
        /// the catch, so later calls still throw on error.
        /// </summary>
        public static GDALRaster TryOpen(string connectionString)
        {
            try
            {
                Gdal.DontUseExceptions();
                Dataset newDs = Gdal.OpenShared(connectionString, Access.GA_ReadOnly);
                if (newDs == null)
                {
                    Gdal.UseExceptions();
                    return null;
                }
                Gdal.UseExceptions();
                // The new instance takes ownership of newDs and releases it in Dispose; the
                // connection string is kept as Filename.
                return new GDALRaster(newDs, connectionString);
            }
            catch
            {
                Gdal.UseExceptions();
                return null;
            }
        }

        /// <summary>
        /// Convenience overload: opens the identifier's connection string under the same
        /// null-on-failure rules.
        /// </summary>
        public static GDALRaster TryOpen(DatasetIdentifier id)
        {
            return TryOpen(id.ConnectionString);
        }

        /// <summary>Opens an image held in memory (a downloaded tile) through a GDAL in-memory file, which goes
        /// with the raster when it is disposed.</summary>
        public static GDALRaster FromMemory(ReadOnlySpan<byte> data)
        {
            // The virtual file must exist before the raster opens its name. On success it is
            // stored in _memoryFile, and Dispose frees it only after the dataset that reads it.
            var file = VirtualFile.CreateInMemory();
            try
            {
                // The span is copied into a managed array because WriteBytes takes an array.
                file.WriteBytes(data.ToArray());
                return new GDALRaster(file.VirtualFilename) { _memoryFile = file };
            }
            catch
            {
                // If the open throws, the virtual file is released here and the original exception
                // is rethrown unchanged, so nothing is left behind.
                file.Dispose();
                throw;
            }
        }

        /// <summary>
        /// Read-only open of a path or connection string; failures surface as exceptions from the
        /// Access overload.
        /// </summary>
        public GDALRaster(string filename):this(filename, Access.GA_ReadOnly)
        {

        }
        public GDALRaster(DatasetIdentifier subds) : this(subds.ConnectionString)
        {

        }

        /// <summary>
        /// Opens with the given access mode. A GDAL exception is rethrown with the filename added
        /// to its message. A null dataset or driver, which can occur when exceptions are disabled,
        /// is turned into an exception too, so a constructed instance always holds both.
        /// </summary>
        public GDALRaster(string filename, Access fileAccess)
        {
            Filename = filename;
            try
            {
                _srcDs = Gdal.OpenShared(filename, fileAccess);
            }
            catch (Exception e)
            {
                throw new Exception("Dataset: " + filename + " could not be opened: " + e.Message);
            }
            if (_srcDs == null)
            {
                throw new Exception("Dataset: " + filename + " could not be opened, GDAL may not support this format.");
            }
            _srcDrv = _srcDs.GetDriver();
            if (_srcDrv == null)
            {
                throw new Exception("Driver could not be opened, GDAL may not support this format.");
            }
        }

        /// <summary>
        /// Opens through OpenEx with a driver list holding only driverShortName, so GDAL does not
        /// try other drivers. The null checks follow the same rules as the Access overload.
        /// </summary>
        public GDALRaster(string filename, string driverShortName)
        {
            Filename = filename;
            try
            {
                _srcDs = Gdal.OpenEx(filename, 0, new[] { driverShortName }, null, null);
            }
            catch (Exception e)
            {
                throw new Exception("Dataset: " + filename + " could not be opened: " + e.Message);
            }
            if (_srcDs == null)
            {
                throw new Exception("Dataset: " + filename + " could not be opened, GDAL may not support this format.");
            }
            _srcDrv = _srcDs.GetDriver();
            if (_srcDrv == null)
            {
                throw new Exception("Driver could not be opened, GDAL may not support this format.");
            }
        }

        /// <summary>
        /// Wraps a 2D array as a one-band MEM dataset. The array stays pinned until Dispose, so it
        /// must not be replaced or resized while the raster is in use.
        /// </summary>
        public GDALRaster(int[,] array, double minX, double maxY, double cellSize, Projection proj = null)
        {
            InitializeMemoryDataset(array, minX, maxY, cellSize, proj);
        }
        public GDALRaster(float[,] array, double minX, double maxY, double cellSize, Projection proj = null)
        {
            InitializeMemoryDataset(array, minX, maxY, cellSize, proj);
        }

        /// <summary>
        /// Flat-array version: array.Length must equal width * height, with rows stored one after
        /// another from the top.
        /// </summary>
        public GDALRaster(float[] array, int width, int height, double minX, double maxY, double cellSize, Projection proj = null)
        {
            InitializeMemoryDataset(array, width, height, minX, maxY, cellSize, proj);
        }

        //Internal use
        internal GDALRaster(Dataset ds, string fn = "")
        {
            Filename = fn;
            _srcDs = ds;
            _srcDrv = _srcDs.GetDriver();
            if (_srcDrv == null)
            {
                throw new Exception("Driver could not be opened, GDAL may not support this format.");
            }
        }

        /// <summary>
        /// Any existing file at filename is deleted first so Create starts from an empty file. The
        /// driver handle is released right after Create, while the dataset it produced is kept and
        /// owned by the returned raster.
        /// </summary>
        public static GDALRaster CreateNew(string filename, string driverName, int xSize, int ySize, int bandCount, DataType dataType)
        {
            if (File.Exists(filename))
            {
                File.Delete(filename);
            }
            Dataset ds = null;

            using (Driver drv = Gdal.GetDriverByName(driverName))
            {
                ds = drv.Create(filename, xSize, ySize, bandCount, dataType, null);
            }
            return new GDALRaster(ds, filename);
        }
        /// <summary>
        /// Requires GDALSetup to be initialised. The name must exist as a file on disk, so
        /// connection strings and virtual paths give false. Shapefiles are rejected before GDAL is
        /// asked.
        /// </summary>
        public static bool IsValidRaster(string filename)
        {
            if (!GDALSetup.IsInitialized)
            {
                throw new Exception("GDALSetup not initialized.");
            }
            if (!File.Exists(filename))
            {
                return false;
            }
            if (filename.RoughlyEndsWith(".shp"))
            {
                return false;
            }
            try
            {
                // Exceptions are turned off so an unreadable file shows up as null instead of
                // throwing. Every path below turns them back on before returning.
                Gdal.DontUseExceptions();
                Dataset newDs = Gdal.OpenShared(filename, Access.GA_ReadOnly);
                if (newDs == null)
                {
                    Gdal.UseExceptions();
                    return false;
                }
                Driver newDrv = newDs.GetDriver();
                if (newDrv == null)
                {
                    newDs.Dispose();
                    Gdal.UseExceptions();
                    return false;
                }
                // The probe dataset and driver are released at once, because only a yes/no answer
                // is needed.
                newDs.Dispose();
                newDrv.Dispose();
                Gdal.UseExceptions();
                return true;
            }
            catch
            {
                Gdal.UseExceptions();
                return false;
            }
        }

        /// <summary>
        /// Removes one VRTRasterBand from a VRT file and shifts every later band number down by
        /// one, so numbers stay contiguous. For example, with bands 1 to 4, removing 2 renumbers 3
        /// to 2 and 4 to 3. Any exception, such as an unreadable file, a band element without a
        /// "band" attribute or a non-numeric number, returns false. Because Save is the last step,
        /// the file is only rewritten when everything succeeded.
        /// </summary>
        public static bool TryRemoveBandFromVRT(string fn, int bandIndex)
        {
            try
            {
                var doc = XElement.Load(fn);
                var matchedElement = doc.Descendants().FirstOrDefault(n => n.Name.LocalName == "VRTRasterBand" && n.Attribute("band").Value == bandIndex.ToString());
                if (matchedElement == null)
                {
                    return false;
                }
                matchedElement.Remove();
                foreach (var b in doc.Descendants().Where(n => n.Name.LocalName == "VRTRasterBand" && int.Parse(n.Attribute("band").Value) > bandIndex))
                {
                    b.Attribute("band").SetValue((int.Parse(b.Attribute("band").Value) - 1).ToString());
                }
                doc.Save(fn);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Returns GDAL's raw "KEY=VALUE" strings for the dataset in the given domain; the empty
        /// domain is the default one.
        /// </summary>
        public string[] GetMetadataItems(string domain = "")
        {
            return _srcDs.GetMetadata(domain);
        }
        /// <summary>
        /// Builds a case-insensitive key/value map from the dataset metadata. Items without '=' are
        /// skipped, values are trimmed, and a repeated key keeps the last value.
        /// </summary>
        public Dictionary<string, string> GetMetadataDictionary(string domain = "")
        {
            System.Collections.Generic.Dictionary<string, string> ret = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (string tok in GetMetadataItems(domain))
            {
                string[] pair = tok.Split('=');
                if (pair.Length == 1)
                {
                    continue;
                }
                ret[pair[0]] = pair[1].Trim();
            }
            return ret;
        }
        public string GetMetadataItem(string metadataKey, string domain = "")
        {
            return _srcDs.GetMetadataItem(metadataKey, domain);
        }
        public void SetMetadataItem(string metadataKey, string metadataValue, string domain = "")
        {
            _srcDs.SetMetadataItem(metadataKey, metadataValue, domain);
        }
        /// <summary>
        /// The band handle is opened only for this call and released straight after the write.
        /// </summary>
        public void SetMetadataItem(int bandIndex, string metadataKey, string metadataValue, string domain = "")
        {
            using (var band = _srcDs.GetRasterBand(bandIndex))
            {
                band.SetMetadataItem(metadataKey, metadataValue, domain);
            }
        }

        public string[] GetMetadataItems(int bandIndex, string domain = "")
        {
            using (var band = _srcDs.GetRasterBand(bandIndex))
            {
                return band.GetMetadata(domain);
            }
        }
        /// <summary>
        /// Band-level counterpart of GetMetadataDictionary. This map uses the default
        /// case-sensitive comparer and keeps values untrimmed, so lookups must match key case
        /// exactly.
        /// </summary>
        public Dictionary<string, string> GetMetadataDictionary(int bandIndex, string domain = "")
        {
            Dictionary<string, string> ret = new Dictionary<string, string>();
            foreach (var tok in GetMetadataItems(bandIndex, domain))
            {
                string[] pair = tok.Split('=');
                if (pair.Length == 1)
                {
                    continue;
                }
                ret[pair[0]] = pair[1];
            }
            return ret;
        }
        public string GetMetadataItem(int bandIndex, string metadataKey, string domain = "")
        {
            using (var band = _srcDs.GetRasterBand(bandIndex))
            {
                return band.GetMetadataItem(metadataKey, domain);
            }
        }

        /// <summary>
        /// Returns the first unit string found under KnownUnitKeys, or an empty string when none is
        /// present.
        /// </summary>
        public string TryParseUnits()
        {
            return TryParseMetadata(KnownUnitKeys, true);
        }
        public string TryParseDataType()
        {
            return TryParseMetadata(KnownDataType, true);
        }

        /// <summary>
        /// Every key is tried at dataset level first, in list order, and only then is each key
        /// tried per band; the per-band pass accepts only the first band's value. Example: if band
        /// 1 alone has "unit"="m", all four dataset lookups miss, "Unit Type" on band 1 is empty,
        /// and "unit" returns "m". A key set only on band 2 or later is not found. The method
        /// returns string.Empty, never null, when nothing matches.
        /// </summary>
        string TryParseMetadata(IList<string> keyOptions, bool fallbackToFirstBandValue)
        {
            var allMetadata = GetMetadataDictionary("");
            foreach (string key in keyOptions)
            {
                if (allMetadata.TryGetValue(key, out string value))
                {
                    return value;
                }
            }
            if (fallbackToFirstBandValue)
            {
                foreach (string key in keyOptions)
                {
                    string[] multi = GetMetadataItemsFromEachBand(key);
                    if (!multi.IsNullOrEmpty())
                    {
                        if (!string.IsNullOrEmpty(multi[0]))
                        {
                            return multi[0];
                        }
                    }
                }
            }
            return string.Empty;
        }

        /// <summary>
        /// For a VRT band, reports the source file and the source band number it reads from. For a
        /// non-VRT dataset, or when no source is found, it reports "" and -1. Filename must be a
        /// path XElement.Load can read.
        /// </summary>
        public void TryIdentifyVRTFileForBand(int bandIndex, out string subRasterFile, out int subRasterBand)
        {
            if (!string.Equals(_srcDrv.ShortName, "VRT", StringComparison.CurrentCultureIgnoreCase))
            {
                subRasterFile = "";
                subRasterBand = -1;
                return;
            }
            XElement vrt = XElement.Load(Filename);
            if (vrt == null)
            {
                subRasterFile = "";
                subRasterBand = -1;
                return;
            }
            // Element names are matched on their local name and the band number is compared as
            // text, so "2" matches band 2.
            var rasterBand = vrt.Descendants().Where(el => el.Name.LocalName.RoughlyEquals("VRTRasterBand") && el.Attribute("band").Value == bandIndex.ToString());
            if (rasterBand == null)
            {
                subRasterFile = "";
                subRasterBand = -1;
                return;
            }
            // Descendants on the filtered sequence searches every matching band element, and the
            // first SourceFilename found is the one used.
            var sourceFile = rasterBand.Descendants("SourceFilename").FirstOrDefault();
            if (sourceFile == null)
            {
                subRasterFile = "";
                subRasterBand = -1;
                return;
            }
            subRasterFile = sourceFile.Value;
            var attr = sourceFile.Attribute("relativeToVRT");
            if (attr != null)
            {
                // A relativeToVRT value of "1" means the path is stored relative to the VRT file,
                // so it is resolved against the VRT's folder.
                if (attr.Value == "1")
                {
                    subRasterFile = Path.Combine(Path.GetDirectoryName(Filename), subRasterFile);
                }
            }
            var sourceBand = rasterBand.Descendants("SourceBand").FirstOrDefault();
            if (sourceBand == null)
            {
                // When the source names no band, or its band text is not a number, band 1 is
                // assumed.
                subRasterBand = 1;
                return;
            }
            if (!int.TryParse(sourceBand.Value, out subRasterBand))
            {
                subRasterBand = 1;
            }
        }

        /// <summary>
        /// Entry i holds band i+1's value for the key. Entries for bands that lack the key come
        /// back as GDAL returns them, which may be null.
        /// </summary>
        public string[] GetMetadataItemsFromEachBand(string metadataKey, string domain = "")
        {
            string[] output = new string[GetBandCount()];
            for (int i = 0; i < output.Length; ++i)
            {
                output[i] = GetMetadataItem(i + 1, metadataKey, domain);
            }
            return output;
        }

        /// <summary>
        /// Returns one time per band, with DateTime.MinValue meaning no time could be read for that
        /// band. Which metadata is used depends on the driver: GRIB valid times, NetCDF time
        /// dimension values, or the VRT "Timestamp" item written by BuildMultibandVRT. Other
        /// drivers get MinValue for every band.
        /// </summary>
        public DateTime[] TryParseDatetimesPerBand()
        {
            int bandCount = GetBandCount();
            DateTime[] output = new DateTime[bandCount];
            for (int i = 0; i < bandCount; ++i)
            {
                output[i] = DateTime.MinValue;
            }
            // A GRIB valid time is a count of seconds from Epoch; TryParseGribTimestamp reads the
            // leading number.
            if (DriverShortName.RoughlyEquals("GRIB"))
            {
                string[] grib_valid_times = GetMetadataItemsFromEachBand("GRIB_VALID_TIME");
                if (grib_valid_times != null && grib_valid_times.Length == bandCount)
                {
                    for (int i = 0; i < bandCount; ++i)
                    {
                        output[i] = TryParseGribTimestamp(grib_valid_times[i]);
                    }
                    return output;
                }
            }
            else if (DriverShortName.RoughlyEquals("NetCDF"))
            {
                // NetCDF band values are offsets along the time dimension. Their unit and origin
                // come from the dataset item "time#units". Without it, the code uses minutes from
                // 1970-01-01.
                string[] nc_times = GetMetadataItemsFromEachBand("NETCDF_DIM_time");
                if (nc_times != null && nc_times.Length == bandCount)
                {
                    if (nc_times.Any(s => !string.IsNullOrEmpty(s)))
                    {
                        DateTime epoch = Epoch;
                        Time timeUnit = Time.Minutes;
                        string unitMetadata = GetMetadataItem("time#units")?.Trim();
                        if (!string.IsNullOrEmpty(unitMetadata))
                        {
                            // Removes a trailing five-character offset that starts with '+', such
                            // as "+0000". This leaves the date and time as the last tokens.
                            if (unitMetadata.Length > 5 && unitMetadata[unitMetadata.Length - 5] == '+')
                            {
                                unitMetadata = unitMetadata.Substring(0, unitMetadata.Length - 5);
                            }
                            // A null separator splits on any whitespace. Expected layout is unit,
                            // a joining word, date and optional time, e.g. ["hours", "since",
                            // "2000-01-01", "00:00:00"].
                            var unitMetaElements = unitMetadata.Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
                            if (unitMetaElements.Length > 1)
                            {
                                Time t = Time.TryParse(unitMetaElements[0]);
                                if (t != null)
                                {
                                    timeUnit = t;
                                    if (unitMetaElements.Length > 2)
                                    {
                                        // The date and time tokens are joined before parsing. If
                                        // they fail to parse, the epoch stays at 1970 while the
                                        // unit read from token 0 is still used.
                                        string epochText = unitMetaElements.Length > 3 ? unitMetaElements[2] + " " + unitMetaElements[3] : unitMetaElements[2];
                                        if (DateTime.TryParse(epochText, out DateTime epochValue))
                                        {
                                            epoch = epochValue;
                                        }
                                    }
                                }
                            }
                        }
                        
                        for (int i = 0; i < bandCount; ++i)
                        {
                            output[i] = DateTime.MinValue;
                            string val = nc_times[i];
                            if (!string.IsNullOrWhiteSpace(val))
                            {
                                val = val.Trim();
                                // Only whole numbers are accepted. Example: with "hours since
                                // 2000-01-01 00:00:00", the value "6" is passed with the hours
                                // unit to AddUnits from 2000-01-01. A fractional value such as
                                // "6.5" fails long.TryParse and stays MinValue.
                                if (long.TryParse(val, out long longTime))
                                {
                                    output[i] = epoch.AddUnits(timeUnit, longTime);
                                }
                            }
                        }
                        return output;
                    }
                }
                // Fallback for a single-band NetCDF file with no usable time dimension. The global
                // data_time item is parsed first as a general date in the current culture, then as
                // a compact "yyyyMMdd" date, so "20200115" becomes midnight on 15 January 2020.
                if (bandCount == 1)
                {
                    string timeOnly = GetMetadataItem("NC_GLOBAL#data_time");
                    if (!string.IsNullOrWhiteSpace(timeOnly))
                    {
                        if (DateTime.TryParse(timeOnly, out DateTime time)) //Check expected metadata
                        {
                            output[0] = time;
                            return output;
                        }
                        if (DateTime.TryParseExact(timeOnly, "yyyyMMdd", null, System.Globalization.DateTimeStyles.None, out time)) //check for a valid date without time
                        {
                            output[0] = time;
                            return output;
                        }
                    }
                }
            }
            else if (DriverShortName.RoughlyEquals("VRT"))
            {
                // VRT band times are read in the exact "yyyy-MM-dd HH:mm:ss" form that
                // BuildMultibandVRT writes. A band with any other text keeps MinValue.
                string[] ts = GetMetadataItemsFromEachBand(VrtTimestampTag);
                if (ts != null && ts.Length == bandCount)
                {
                    for (int i = 0; i < ts.Length; ++i)
                    {
                        if (DateTime.TryParseExact(ts[i], "yyyy-MM-dd HH:mm:ss", null, System.Globalization.DateTimeStyles.None, out DateTime time))
                        {
                            output[i] = time;
                        }
                        else
                        {
                            output[i] = DateTime.MinValue;
                        }
                    }
                }
            }
            return output;
        }

        /// <summary>
        /// Forecast issue (reference) times per band. Only GRIB files carry them here, through
        /// GRIB_REF_TIME; every other driver gets MinValue for all bands.
        /// </summary>
        public DateTime[] TryParseForecastIssueTimesPerBand()
        {
            int bandCount = GetBandCount();
            DateTime[] output = new DateTime[bandCount];
            for (int i = 0; i < bandCount; ++i)
            {
                output[i] = DateTime.MinValue;
            }
            if (DriverShortName.RoughlyEquals("GRIB"))
            {
                string[] grib_issue_times = GetMetadataItemsFromEachBand("GRIB_REF_TIME");
                if (grib_issue_times != null && grib_issue_times.Length == bandCount)
                {
                    for (int i = 0; i < bandCount; ++i)
                    {
                        output[i] = TryParseGribTimestamp(grib_issue_times[i]);
                    }
                    return output;
                }
            }
            return output;
        }

        /// <summary>
        /// Reads the first space-separated token as seconds from Epoch. For example, "1577836800
        /// sec UTC" gives 2020-01-01 00:00:00. Blank or non-numeric text gives MinValue.
        /// </summary>
        static DateTime TryParseGribTimestamp(string time)
        {
            time = time.Trim();
            if (string.IsNullOrEmpty(time))
            {
                return DateTime.MinValue;
            }
            if (long.TryParse(time.Split(' ')[0], out long gribEpoch))
            {
                return Epoch.AddSeconds(gribEpoch);
            }
            return DateTime.MinValue;
        }

        /// <summary>
        /// The SUBDATASETS domain is read in consecutive pairs of items. The key is the text after
        /// the last '=' in the even-indexed item, and the value is the same from the next item. An
        /// empty domain or an odd item count returns an empty map, and a repeated key keeps its
        /// last pair.
        /// </summary>
        public Dictionary<string, string> GetSubDatasets()
        {
            string[] datasetItems = GetMetadataItems("SUBDATASETS");
            var ret = new Dictionary<string, string>();
            if (datasetItems.Length == 0)
            {
                return ret;
            }
            if (datasetItems.Length % 2 != 0)
            {
                return ret;
            }
            for (int i = 0; i < datasetItems.Length; i += 2)
            {
                string name = datasetItems[i].Split('=').LastOrDefault().Trim();
                string connectionString = datasetItems[i + 1].Split('=').LastOrDefault().Trim();
                ret[name] = connectionString;
            }
            return ret;
        }
        /// <summary>
        /// Opens the file only long enough to list its subdatasets, then releases it.
        /// </summary>
        public static Dictionary<string, string> GetSubDatasets(string filename)
        {
            using (GDALRaster ds = new GDALRaster(filename))
            {
                return ds.GetSubDatasets();
            }
        }

        public double GetCellSizeX()
        {

            // Extent width divided by column count; for example, an extent 1000 units wide over
            // 200 columns gives 5. Y below does the same with height and rows.
            return GetFullNativeExtents().Width / PixelsWide;
        }

        public double GetCellSizeY()
        {

            return GetFullNativeExtents().Height / PixelsTall;
        }

        /// <summary>
        /// Maps band 1's GDAL type to a CLR type, so other bands are not considered. GDAL types not
        /// listed here give null.
        /// </summary>
        public Type GetDataType()
        {
            Band b = _srcDs.GetRasterBand(1);
            if (b == null)
            {
                return null;
            }
            switch (b.DataType)
            {
                case DataType.GDT_Byte:
                    return typeof(byte);
                case DataType.GDT_Float32:
                    return typeof(float);
                case DataType.GDT_Float64:
                    return typeof(double);
                case DataType.GDT_Int16:
                    return typeof(short);
                case DataType.GDT_Int32:
                    return typeof(int);
                case DataType.GDT_UInt16:
                    return typeof(ushort);
                case DataType.GDT_UInt32:
                    return typeof(uint);
            }
            return null;
        }

        /// <summary>
        /// Returns gdalinfo-style text for the open dataset using default options.
        /// </summary>
        public string GetGDALInfo()
        {
            return Gdal.GDALInfo(_srcDs, new GDALInfoOptions(null));
        }

        /// <summary>Reads every band whole into buffer, one after another.</summary>
        public void ReadRaster<T>(T[] buffer) where T : struct, IEquatable<T>
        {
            // buffer must hold at least bands × width × height values. Band b is copied to offset
            // (b-1) × width × height; for example, with 3 bands of 100×50, band 2 starts at 5000.
            // The temporary band array is sized on the first read and reused for later bands.
            int size = PixelsWide * PixelsTall;
            T[] band = null;
            for (int b = 1; b <= GetBandCount(); b++)
            {
                ReadBand(b, ref band);
                Array.Copy(band, 0, buffer, (b - 1) * size, size);
            }
        }

        /// <summary>
        /// Reads a whole band at native size. The buffer is passed to EnsureArraySize with width ×
        /// height, and callers in this class pass null and then use the filled array.
        /// </summary>
        public void ReadBand<T>(int band, ref T[] buffer) where T : struct, IEquatable<T>
        {
            ValidateBandIndex(band);
            using (Band b = _srcDs.GetRasterBand(band))
            {
                int xSize = b.XSize;
                int ySize = b.YSize;
                Utility.Buffers.EnsureArraySize(ref buffer, ySize * xSize);
                ReadBandInternal(b, 0, 0, xSize, ySize, xSize, ySize, buffer);
            }
        }
        public void ReadBand<T>(int band, ref T[,] buffer) where T: struct, IEquatable<T>
        {
            ValidateBandIndex(band);
            using (Band b = _srcDs.GetRasterBand(band))
            {
                int xSize = b.XSize;
                int ySize = b.YSize;
                Utility.Buffers.EnsureArraySize(ref buffer, ySize, xSize);
                var flat = new T[ySize * xSize];
                ReadBandInternal(b, 0, 0, xSize, ySize, xSize, ySize, flat);
                // The flat row-major read is block-copied into the [rows, columns] array, which
                // has the same memory layout, so buffer[y, x] is column x of row y.
                Buffer.BlockCopy(flat, 0, buffer, 0, flat.Length * System.Runtime.InteropServices.Marshal.SizeOf<T>());
            }
        }

        /// <summary>
        /// Reads a pixel window and lets GDAL resize it to xOutSize × yOutSize. The window must lie
        /// inside the band, and the result is copied from a temporary array into buffer.
        /// </summary>
        void ReadBand<T>(int band, PixelRange readRange, int xOutSize, int yOutSize, ref T[] buffer) where T : struct, IEquatable<T>
        {
            ValidateBandIndex(band);
            using (Band b = _srcDs.GetRasterBand(band))
            {
                ValidateBandReadArgs(b, readRange);
                Utility.Buffers.EnsureArraySize(ref buffer, yOutSize * xOutSize);
                int typeSize = System.Runtime.InteropServices.Marshal.SizeOf<T>();
                T[] buf = new T[xOutSize * yOutSize];
                ReadBandInternal(b, readRange, xOutSize, yOutSize, buf);
                Buffer.BlockCopy(buf, 0, buffer, 0, buf.Length * typeSize);
            }
        }

        /// <summary>
        /// Reads one band onto an arbitrary grid in the raster's own coordinate system.
        /// validDataRegion reports which pixels of readRaster the native raster covers; if it is
        /// null the method returns at once and buffer is not touched. Otherwise buffer ends with
        /// readRaster.Rows × readRaster.Cols values. The path depends on whether the native cells
        /// are coarser than the requested ones and whether the request lies fully inside the native
        /// extent.
        /// </summary>
        public void ReadBand<T>(int band, RasterDefinition readRaster, ref T[] buffer, out PixelRange validDataRegion) where T : struct, IEquatable<T>
        {
            if (!IsGeoReferenced())
            {
                throw new Exception("Raster " + Filename + " is not georeferenced.");
            }
            if (!readRaster.IsValid())
            {
                throw new ArgumentException("readRaster is malformed");
            }
            ValidateBandIndex(band);
            var nativeDefinition = GetNativeRaster();
            // A range in readRaster's pixels covering the part of the request that overlaps the
            // native raster. The subRange below is the converse: native pixels that cover the
            // request.
            validDataRegion = readRaster.GetPixelRange(nativeDefinition, PixelRangeOptions.BoundsContained);
            if (validDataRegion.IsNull())
            {
                return;
            }
            Utility.Buffers.EnsureArraySize(ref buffer, readRaster.Rows * readRaster.Cols);
            PixelRange subRange = nativeDefinition.GetPixelRange(readRaster, PixelRangeOptions.BoundsContained);
            // A one-pixel border is added around subRange, limited to the native raster's edges,
            // so resampling has neighbouring values at the borders.
            PixelRange bufferedRange = subRange.BufferConstrained(1, nativeDefinition);
            // Native cells larger than requested cells means upsampling, e.g. 30-unit data
            // requested at 10 units. In that case the native block is read unchanged and
            // MemoryRaster does the resampling and cropping.
            if (nativeDefinition.CellSize > readRaster.CellSize)
            {
                //To cut down on cost of resampling, read the raster plus buffer first, resample that, then crop. Always 1 px buffer. Too much data is cheaper than not enough.
                T[] bufferedBuffer = new T[bufferedRange.CellCount];
                ReadBandInternal(band, bufferedRange, bufferedBuffer);
                var bufferedMr = MemoryRaster<T>.FromBuffer(nativeDefinition.GetSubRaster(bufferedRange), bufferedBuffer);
                // The band's nodata value is passed on so Resample can tell missing cells from
                // real values.
                if (TryGetNoData(band, out T ndv))
                {
                    bufferedMr.NoDataValue = ndv;
                }
                bufferedMr.Resample(new ResampleArgs(readRaster), ref buffer);
            }
            else
            {
                //If buffer is the same as the full bounds, just read whole data chunk.
                if (validDataRegion == readRaster.FullRange())
                {
                    // The request lies fully inside the data, so GDAL reads subRange straight into
                    // the requested output size and resamples during the read itself.
                    ReadBandInternal(band, subRange, readRaster.Cols, readRaster.Rows, buffer);
                }
                //If not, read just the valid data region and resample that, lets resample do the cropping. We already have the data loaded.
                else
                {
                    // The request is partly outside the data. Only the covered part is read, at
                    // its output size, into a raster whose extent is that part, and Resample
                    // places it on the full request grid.
                    T[] rawReadBuffer = new T[validDataRegion.CellCount];
                    ReadBandInternal(band, subRange, validDataRegion.ColCount, validDataRegion.RowCount, rawReadBuffer);
                    var mr = MemoryRaster<T>.FromBuffer(new RasterDefinition(nativeDefinition.RangeExtent(subRange), validDataRegion.RowCount, validDataRegion.ColCount), rawReadBuffer);
                    if (TryGetNoData(band, out T ndv))
                    {
                        mr.NoDataValue = ndv;
                    }
                    mr.Resample(new ResampleArgs(readRaster), ref buffer);
                }
            }
        }

        /// <summary>
        /// Reads an explicit pixel window, and the output size may differ from the window size. A
        /// non-default fillValue is written to the whole buffer before the read; the default value
        /// skips that pass. The window's end must not pass the band's edge, and its lengths must
        /// not be negative.
        /// </summary>
        public void ReadBand<T>(int band, int xOffset, int yOffset, int xLength, int yLength, int xOutLength, int yOutLength, ref T[] buffer, T fillValue = default) where T : struct, IEquatable<T>
        {
            ValidateBandIndex(band);
            using (Band b = _srcDs.GetRasterBand(band))
            {
                ValidateBandReadArgs(b, xOffset, yOffset, xLength, yLength);
                Utility.Buffers.EnsureArraySize(ref buffer, xOutLength * yOutLength);
                if (!fillValue.Equals(default(T)))
                {
                    Utility.Buffers.ArraySetAll(buffer, fillValue);
                }
                ReadBandInternal(b, xOffset, yOffset, xLength, yLength, xOutLength, yOutLength, buffer);
            }
        }
        /// <summary>
        /// Multi-band version of the georeferenced ReadBand. The result is a [bands, cells] array
        /// in which row band-1 holds that band on readRaster's grid. validDataRegion has the same
        /// meaning as in ReadBand, and a null region returns before buffer is sized.
        /// </summary>
        public void ReadBands<T>(RasterDefinition readRaster, ref T[,] buffer, out PixelRange validDataRegion) where T : struct, IEquatable<T>
        {
            // GDAL reads are made under a lock on this instance, so concurrent ReadBands calls on
            // one raster do not use the dataset at the same time. Resampling and copying happen
            // outside the lock.
            var self = this;
            if (!IsGeoReferenced())
            {
                throw new Exception("Raster " + Filename + " is not georeferenced.");
            }
            if (!readRaster.IsValid())
            {
                throw new ArgumentException("readRaster is malformed");
            }
            var nativeDefinition = GetNativeRaster();
            validDataRegion = readRaster.GetPixelRange(nativeDefinition, PixelRangeOptions.BoundsContained);
            if (validDataRegion.IsNull())
            {
                return;
            }
            int bands = GetBandCount();
            Utility.Buffers.EnsureArraySize(ref buffer, bands, readRaster.CellCount);
            int typeSize = System.Runtime.InteropServices.Marshal.SizeOf<T>();
            // Byte size of one band's row in buffer. Band b is block-copied to byte offset (b-1) ×
            // bandSize.
            int bandSize = readRaster.CellCount * typeSize;
            T[] singleband_buffer = new T[readRaster.CellCount];
            PixelRange subRange = nativeDefinition.GetPixelRange(readRaster, PixelRangeOptions.BoundsContained);
            PixelRange bufferedRange = subRange.BufferConstrained(1, nativeDefinition);
            if (nativeDefinition.CellSize > readRaster.CellSize)
            {
                //To cut down on cost of resampling, read the raster plus buffer first, resample that, then crop. Always 1 px buffer. Too much data is cheaper than not enough.
                T[] bufferedBuffer = new T[bufferedRange.CellCount];
                for (int band = 1; band <= bands; ++band)
                {
                    lock (self)
                    {
                        ReadBandInternal(band, bufferedRange, bufferedBuffer);
                    }
                    var bufferedMr = MemoryRaster<T>.FromBuffer(nativeDefinition.GetSubRaster(bufferedRange), bufferedBuffer);
                    if (TryGetNoData(band, out T ndv))
                    {
                        bufferedMr.NoDataValue = ndv;
                    }
                    bufferedMr.Resample(new ResampleArgs(readRaster), ref singleband_buffer);
                    Buffer.BlockCopy(singleband_buffer, 0, buffer, (band - 1) * bandSize, bandSize);
                }
            }
            else
            {
                //If buffer is the same as the full bounds, just read whole data chunk.
                if (validDataRegion == readRaster.FullRange())
                {
                    for (int band = 1; band <= bands; ++band)
                    {
                        lock (self)
                        {
                            ReadBandInternal(band, subRange, readRaster.Cols, readRaster.Rows, singleband_buffer);
                        }
                        Buffer.BlockCopy(singleband_buffer, 0, buffer, (band - 1) * bandSize, bandSize);
                    }
                }
                //If not, read just the valid data region and resample that, lets resample do the cropping. We already have the data loaded.
                else
                {
                    T[] rawReadBuffer = new T[validDataRegion.CellCount];
                    RasterDefinition def = new RasterDefinition(nativeDefinition.RangeExtent(subRange), validDataRegion.RowCount, validDataRegion.ColCount);
                    MemoryRaster<T> mr = MemoryRaster<T>.FromBuffer(def, rawReadBuffer);
                    for (int band = 1; band <= bands; ++band)
                    {
                        lock (self)
                        {
                            ReadBandInternal(band, subRange, validDataRegion.ColCount, validDataRegion.RowCount, rawReadBuffer);
                        }
                        // The output is reset to the band's nodata value, or to default, before
                        // resampling. Any cell that Resample leaves unwritten then holds that
                        // value instead of a value from the previous band.
                        if (TryGetNoData(band, out T ndv))
                        {
                            mr.NoDataValue = ndv;
                            Utility.Buffers.ArraySetAll(singleband_buffer, ndv);
                        }
                        else
                        {
                            Utility.Buffers.ArraySetAll(singleband_buffer, default(T));
                        }
                        mr.Resample(new ResampleArgs(readRaster), ref singleband_buffer);
                        Buffer.BlockCopy(singleband_buffer, 0, buffer, (band - 1) * bandSize, bandSize);
                    }
                }
            }
        }

        /// <summary>
        /// Reads bands onto destRaster in destProj. When destProj is null or equal to the native
        /// projection, this is a plain ReadRaster. Otherwise the destination area is cut from the
        /// source with gdal_translate into a temporary GeoTIFF, warped from that file, and the
        /// temporary file is then deleted. Bands left out of bandList come back as null entries.
        /// </summary>
        public RasterData<T> ReadWarpedRaster<T>(Projection destProj, RasterDefinition destRaster, IList<int> bandList=null) where T:struct, IEquatable<T>
        {
            if (!IsGeoReferenced())
            {
                throw new Exception("Expected raster to be georeferenced.");
            }
            if (!destRaster.IsValid())
            {
                throw new ArgumentException("destRaster is malformed, bad width/height.");
            }
            Projection nativeProj = GetProjection();
            if (nativeProj == null)
            {
                throw new Exception("Source projection for this raster was not detected. Please use function OverwriteProjection for this raster.");
            }
            if (destProj == null || nativeProj.IsEqual(destProj))
            {
                return ReadRaster<T>(destRaster, bandList);
            }

            NextTemp();
            // destProjExtents is the destination extent's bounding box expressed in the native
            // projection.
            Extent destProjExtents = Projector.GetBoundingBox(destRaster.Extent, destProj, nativeProj);
            Point[] pts = new Point[2];
            pts[0] = destProjExtents.UpperLeft;
            pts[1] = destProjExtents.LowerRight;
            // Those native corners are projected into the destination system. If they land within
            // 0.001 of the native values, the two projections agree numerically, so no warping is
            // needed.
            Projector.TransformPoints(nativeProj, destProj, pts);
            Extent QuadSrcExtents = new Extent(pts[0].X, pts[1].X, pts[1].Y, pts[0].Y);
            if (destProjExtents.ToleranceEquals(QuadSrcExtents, 0.001))
            {
                return ReadRaster<T>(destRaster, bandList);
            }
            //Data is in native ds before projection, so pixel sizes won't change from these calculations
            double destWestBuffer = destRaster.Left - pts[0].X; //dest left, quad upper left x
            double destEastBuffer = pts[1].X - destRaster.Right; //quad lower right x, dest right
            double destTopBuffer = pts[0].Y - destRaster.Top; //quad upper left y, dest top
            double destBottomBuffer = destRaster.Bottom - pts[1].Y; //dest bottom, quad lower right y.
            // The overshoot as a fraction of the destination width or height becomes extra output
            // pixels. Example: with 100 columns over 1000 units and 50 units of overshoot on each
            // side, the fraction is 0.1, 10 columns are added, and -outsize is 110.
            double horizontalPercentBuffer = (destWestBuffer + destEastBuffer) / (destRaster.Right - destRaster.Left);
            double verticalPercentBuffer = (destTopBuffer + destBottomBuffer) / (destRaster.Top - destRaster.Bottom);
            int horizontalBufferPixelAddition = (int)Math.Round(destRaster.Cols * horizontalPercentBuffer);
            int verticalBufferPixelAddition = (int)Math.Round(destRaster.Rows * verticalPercentBuffer);


            string bandParam = "";
            // Exactly one requested band is passed to gdal_translate as -b, so the temporary file
            // holds only that band. Larger lists translate every band.
            if (bandList != null && bandList.Count == 1)
            {
                bandParam = "-b " + bandList.First().ToString() + " ";
            }
            string conString = Filename;
            // A name with exactly three colons is passed as it stands, without quotes; any other
            // name is wrapped in double quotes for the command line.
            if (conString.Count(c => c == ':') != 3)
            {
                conString = "\"" + conString + "\"";
            }

            // Coordinates are written with the invariant culture so the decimal separator is
            // always '.'. -projwin takes the upper-left X and Y, then the lower-right X and Y, in
            // native units, and -a_srs stamps the native projection on the result.
            Executables.GdalTranslate(" " + conString + " \"" + _cropTempFile + "\" -projwin " + destProjExtents.Left.ToString(CultureInfo.InvariantCulture) + " " + destProjExtents.Top.ToString(CultureInfo.InvariantCulture) + " " + destProjExtents.Right.ToString(CultureInfo.InvariantCulture) + " " + destProjExtents.Bottom.ToString(CultureInfo.InvariantCulture)
                + " -outsize " + (destRaster.Cols + horizontalBufferPixelAddition).ToString() + " " + (destRaster.Rows + verticalBufferPixelAddition).ToString() + " " + bandParam + "-a_srs " + nativeProj.GetCommandLineString(), out _, out string translateError);
            // The tool's error stream is attached to the exception so a failed crop can be
            // diagnosed.
            if (!File.Exists(_cropTempFile))
            {
                throw new FileNotFoundException("_cropTempFile was not created. GdalTranslate previous error: " + translateError);
            }

            RasterData<T> output;
            using (GDALRaster tempRas = new GDALRaster(_cropTempFile))
            {
                if (string.IsNullOrEmpty(bandParam))
                {
                    output = tempRas.GetWarped<T>(destProj, destRaster, bandList);
                }
                else
                {
                    // The temporary file has only the requested band, so everything in it is
                    // warped. That band is then moved to position BandIndex-1 in a list as long as
                    // the original band count, with null entries elsewhere.
                    output = tempRas.GetWarped<T>(destProj, destRaster, null);
                    int expectedCount = GetBandCount();
                    List<T[]> outputWithPadding = new List<T[]>(expectedCount);
                    for (int i = 0; i < expectedCount; ++i)
                    {
                        outputWithPadding.Add(null);
                    }
                    outputWithPadding[bandList.First() - 1] = output.Bands.First();
                    output = new RasterData<T>(output.Domain, output.ValidRegion, outputWithPadding); //There's no way to just change the bands in place. The bands collection is readonly, but the band references aren't.
                }
            }

            try
            {
                // Failure to delete the temporary file is ignored so a successful read is still
                // returned.
                System.IO.File.Delete(_cropTempFile);
            }
            catch
            {

            }
            return output;
        }

        /// <summary>
        /// Reads each selected band onto readRaster through the georeferenced ReadBand. Unselected
        /// bands become null so that list index band-1 still matches band numbers. The region
        /// returned is the one from the last band read, or NullRange if no band was read.
        /// </summary>
        public RasterData<T> ReadRaster<T>(RasterDefinition readRaster, IList<int> bandList = null, T fillValue = default) where T : struct, IEquatable<T>
        {
            if (!readRaster.IsValid())
            {
                throw new ArgumentException("readRaster is malformed, bad width/height.");
            }
            int bandCount = GetBandCount();
            List<T[]> bands = new List<T[]>(bandCount);
            PixelRange validRegion = PixelRange.NullRange;
            for (int band = 1; band <= bandCount; ++band)
            {
                if (bandList != null && !bandList.Contains(band))
                {
                    bands.Add(null);
                }
                else
                {
                    T[] bandBuffer = null;
                    ReadBand<T>(band, readRaster, ref bandBuffer, out validRegion);
                    bands.Add(bandBuffer);
                }
            }
            return new RasterData<T>(readRaster, validRegion, bands);
        }

        /// <summary>
        /// Reads selected bands at full native size. Unselected bands are null, and the domain is
        /// the native grid with its full pixel range.
        /// </summary>
        public RasterData<T> ReadEntireRaster<T>(IList<int> bandList = null, T fillValue = default) where T : struct, IEquatable<T>
        {
            int bandCount = GetBandCount();
            List<T[]> bands = new List<T[]>(bandCount);
            for (int band = 1; band <= bandCount; ++band)
            {
                if (bandList != null && !bandList.Contains(band))
                {
                    bands.Add(null);
                }
                else
                {
                    T[] bandBuffer = null;
                    ReadBand<T>(band, ref bandBuffer);
                    bands.Add(bandBuffer);
                }
            }
            RasterDefinition nativeDefinition = GetNativeRaster();
            return new RasterData<T>(nativeDefinition, nativeDefinition.FullRange(), bands);
        }

        /// <summary>
        /// Band numbers are one-based: valid values run from 1 to GetBandCount().
        /// </summary>
        void ValidateBandIndex(int band)
        {
            int bandCount = GetBandCount();
            if (band < 1 || band > bandCount)
            {
                throw new Exception("Band (" + band.ToString() + ") specified is out of range in " + Filename);
            }
        }

        /// <summary>
        /// Rejects a window that runs past the band's right or bottom edge, or that has a negative
        /// length.
        /// </summary>
        static void ValidateBandReadArgs(Band b, int srcxOffset, int srcYOffset, int srcXLength, int srcYLength)
        {
            int xSize = b.XSize;
            int ySize = b.YSize;
            if (srcxOffset + srcXLength > xSize)
            {
                throw new Exception("X Dimensions specified are out of range");
            }
            if (srcYOffset + srcYLength > ySize)
            {
                throw new Exception("Y Dimensions specified are out of range");
            }
            if (srcXLength < 0 || srcYLength < 0)
            {
                throw new ArgumentException("srcXLength/srcYLength are malformed, can't be negative.");
            }
        }

        /// <summary>
        /// Rejects a range that runs past the band's edges or starts at a negative column or row.
        /// </summary>
        static void ValidateBandReadArgs(Band b, PixelRange range)
        {
            int xSize = b.XSize;
            int ySize = b.YSize;
            if (range.Left + range.Width > xSize)
            {
                throw new Exception("X Dimensions specified are out of range");
            }
            if (range.Top + range.Height > ySize)
            {
                throw new Exception("Y Dimensions specified are out of range");
            }
            if (range.Left < 0 || range.Top < 0)
            {
                throw new ArgumentException("Range is malformed, can't be negative.");
            }
        }

        /// <summary>
        /// Reads a range at its own size, so no resampling happens during the read.
        /// </summary>
        void ReadBandInternal<T>(int bandIndex, PixelRange range, T[] buf) where T : struct, IEquatable<T>
        {
            using (Band b = _srcDs.GetRasterBand(bandIndex))
            {
                ReadBandInternal(b, range, range.Width, range.Height, buf);
            }
        }

        void ReadBandInternal<T>(int bandIndex, PixelRange range, int xOutsize, int yOutsize, T[] buf) where T : struct, IEquatable<T>
        {
            using (Band b = _srcDs.GetRasterBand(bandIndex))
            {
                ReadBandInternal(b, range, xOutsize, yOutsize, buf);
            }
        }

        static void ReadBandInternal<T>(Band b, PixelRange range, int xOutsize, int yOutsize, T[] buf) where T : struct, IEquatable<T>
        {
            ReadBandInternal(b, range.Left, range.Top, range.Width, range.Height, xOutsize, yOutsize, buf);
        }

        /// <summary>
        /// Dispatches on T to the typed GDAL ReadRaster. GDAL converts from the band's stored type
        /// to the buffer type, and resamples when the output size differs from the window. Only
        /// byte, short, int, float and double buffers are supported; any other T throws
        /// NotSupportedException. Spacing arguments of zero mean values are packed row after row.
        /// </summary>
        static void ReadBandInternal<T>(Band b, int srcXOffset, int srcYOffset, int srcXLength, int srcYLength, int xOutsize, int yOutsize, T[] buf) where T : struct, IEquatable<T>
        {
            if (typeof(T) == typeof(byte))
            {
                b.ReadRaster(srcXOffset, srcYOffset, srcXLength, srcYLength, buf as byte[], xOutsize, yOutsize, 0, 0);
                return;
            }
            if (typeof(T) == typeof(short))
            {
                b.ReadRaster(srcXOffset, srcYOffset, srcXLength, srcYLength, buf as short[], xOutsize, yOutsize, 0, 0);
                return;
            }
            if (typeof(T) == typeof(int))
            {
                b.ReadRaster(srcXOffset, srcYOffset, srcXLength, srcYLength, buf as int[], xOutsize, yOutsize, 0, 0);
                return;
            }
            if (typeof(T) == typeof(float))
            {
                b.ReadRaster(srcXOffset, srcYOffset, srcXLength, srcYLength, buf as float[], xOutsize, yOutsize, 0, 0);
                return;
            }
            if (typeof(T) == typeof(double))
            {
                b.ReadRaster(srcXOffset, srcYOffset, srcXLength, srcYLength, buf as double[], xOutsize, yOutsize, 0, 0);
                return;
            }
            throw new NotSupportedException();
        }

        /// <summary>
        /// Reprojects the dataset onto destRaster in destProjection. The source projection comes
        /// from GetProjection, so an override is honoured, and it must be non-null. Bands left out
        /// of bandList are returned as null.
        /// </summary>
        public RasterData<T> GetWarped<T>(Projection destProjection, RasterDefinition destRaster, IList<int> bandList = null) where T : struct, IEquatable<T>
        {
            RasterData<T> output;
            if (UseMarksWarpingMethod && typeof(T) == typeof(float))
            {
                // The managed path reads the whole raster as float and warps each selected band
                // with one shared transformer.
                RasterData<T> source = ReadEntireRaster<T>(bandList);
                RasterDefinition nativeDefinition = GetNativeRaster();
                List<float[]> warpedBands = new List<float[]>();
                using (ReprojectionTransformer transformer = new ReprojectionTransformer(GetProjection(), destProjection))
                {
                    float[] warpBuffer = null;
                    for (int band = 1; band <= GetBandCount(); ++band)
                    {
                        if (bandList != null && !bandList.Contains(band))
                        {
                            warpedBands.Add(null);
                            continue;
                        }
                        float[] bandData = source.Bands[band - 1] as float[];
                        RasterOperations.WarpData<float>(nativeDefinition, bandData, destRaster, ref warpBuffer, transformer);
                        // ToArray copies the result because warpBuffer is reused for the next
                        // band.
                        warpedBands.Add(warpBuffer.ToArray());
                    }
                    output = new RasterData<float>(destRaster, destRaster.FullRange(), warpedBands) as RasterData<T>;
                }
            }
            else
            {
                // GDAL builds a virtual warped dataset using nearest-neighbour sampling and 0.125
                // as the allowed error. ReadRaster then crops and resamples from it onto
                // destRaster.
                Dataset warpedDs = Gdal.AutoCreateWarpedVRT(_srcDs, GetProjection().GetWKT(), destProjection.GetWKT(), ResampleAlg.GRA_NearestNeighbour, 0.125);
                using (GDALRaster warpedRaster = new GDALRaster(warpedDs, ""))
                {
                    output = warpedRaster.ReadRaster<T>(destRaster, bandList);
                }
            }
            return output;
        }

        /// <summary>
        /// pxIdx is a linear cell index on the native grid, converted to column and row by
        /// CellIndex2D. The value is read with a 1×1 window.
        /// </summary>
        public T ReadPixel<T>(int bandIndex, int pxIdx) where T : struct, IEquatable<T>
        {
            Pixel px = GetNativeRaster().CellIndex2D(pxIdx);
            using (Band b = _srcDs.GetRasterBand(bandIndex))
            {
                T[] value = new T[1];
                ReadBandInternal(b, px.X, px.Y, 1, 1, 1, 1, value);
                return value[0];
            }
        }

        public T ReadPixel<T>(int bandIndex, Pixel px) where T : struct, IEquatable<T>
        {
            using (Band b = _srcDs.GetRasterBand(bandIndex))
            {
                T[] value = new T[1];
                ReadBandInternal(b, px.X, px.Y, 1, 1, 1, 1, value);
                return value[0];
            }
        }

        /// <summary>
        /// Makes one 1×1 GDAL read per requested index. Output order follows the order of pixels,
        /// and repeated indexes are read again.
        /// </summary>
        public T[] ReadPixels<T>(int bandIndex, IList<int> pixels) where T : struct, IEquatable<T>
        {
            RasterDefinition nativeDefinition = GetNativeRaster();
            using (Band b = _srcDs.GetRasterBand(bandIndex))
            {
                T[] value = new T[1];
                T[] output = new T[pixels.Count];
                for (int i = 0; i < pixels.Count; ++i)
                {
                    int pxIdx = pixels[i];
                    Pixel px = nativeDefinition.CellIndex2D(pxIdx);
                    ReadBandInternal(b, px.X, px.Y, 1, 1, 1, 1, value);
                    output[i] = value[0];
                }
                return output;
            }
        }

        /// <summary>
        /// Returns the value at one cell for every band; entry i belongs to band i+1.
        /// </summary>
        public T[] ReadPixel<T>(int pxIdx) where T : struct, IEquatable<T>
        {
            int bandCount = GetBandCount();
            T[] output = new T[bandCount];
            Pixel px = GetNativeRaster().CellIndex2D(pxIdx);
            T[] value = new T[1];
            for (int i = 0; i < bandCount; ++i)
            {
                using (Band b = _srcDs.GetRasterBand(i + 1))
                {
                    ReadBandInternal(b, px.X, px.Y, 1, 1, 1, 1, value);
                    output[i] = value[0];
                }
            }
            return output;
        }

        /// <summary>
        /// Output row i is band i+1 and column j is pixels[j]. Each band is opened once, and all of
        /// its cells are read before the next band.
        /// </summary>
        public T[,] ReadPixels<T>(IList<int> pixels) where T : struct, IEquatable<T>
        {
            int bandCount = GetBandCount();
            T[,] output = new T[bandCount, pixels.Count];
            RasterDefinition nativeDefinition = GetNativeRaster();
            T[] value = new T[1];
            for (int i = 0; i < bandCount; ++i)
            {
                using (Band b = _srcDs.GetRasterBand(i + 1))
                {
                    for (int j = 0; j < pixels.Count; ++j)
                    {
                        int pxIdx = pixels[j];
                        Pixel px = nativeDefinition.CellIndex2D(pxIdx);
                        ReadBandInternal(b, px.X, px.Y, 1, 1, 1, 1, value);
                        output[i, j] = value[0];
                    }
                }
            }
            return output;
        }

        /// <summary>
        /// GDAL GetStatistics with approximation off and forcing off: stored statistics are
        /// returned, and nothing is computed.
        /// </summary>
        public void ReadStats(int bandIndex, out double Min, out double Max, out double Mean, out double Stddev)
        {
            ValidateBandIndex(bandIndex);
            _srcDs.GetRasterBand(bandIndex).GetStatistics(0, 0, out Min, out Max, out Mean, out Stddev);
        }

        /// <summary>
        /// Same call with forcing on, so GDAL computes exact statistics when none are stored.
        /// </summary>
        public void ComputeStats(int bandIndex, out double min, out double max, out double Mean, out double Stddev)
        {
            ValidateBandIndex(bandIndex);
            _srcDs.GetRasterBand(bandIndex).GetStatistics(0, 1, out min, out max, out Mean, out Stddev);
        }

        public int GetBandCount()
        {
            return _srcDs.RasterCount;
        }

        /// <summary>
        /// True only when the extent's lower-left Y is below its upper-left Y. A flat or inverted
        /// extent counts as not georeferenced, and the georeferenced read paths refuse it.
        /// </summary>
        public bool IsGeoReferenced()
        {
            Extent extent = GetFullNativeExtents();
            if (extent.LowerLeft.Y >= extent.UpperLeft.Y)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// GDAL data type enum names per band, e.g. "GDT_Float32".
        /// </summary>
        public string[] BandDataType()
        {
            int bands = _srcDs.RasterCount;
            string[] retVal = new string[bands];
            for (int i = 0; i < bands; ++i)
            {
                using (Band b = _srcDs.GetRasterBand(i + 1))
                {
                    retVal[i] = b.DataType.ToString();
                }
            }
            return retVal;
        }

        /// <summary>
        /// Removes the prefix, so "GDT_Float32" becomes "Float32". CreateBandXML writes these names
        /// into VRT XML.
        /// </summary>
        public string[] BandDataType_FriendlyName()
        {
            string[] r = BandDataType();
            for (int i = 0; i < r.Length; ++i)
            {
                r[i] = r[i].Replace("gdt_", "").Replace("GDT_", "");
            }
            return r;
        }

        /// <summary>
        /// One entry per band. NaN marks a band with no nodata value set, so a band whose nodata
        /// value is NaN also reads as having none.
        /// </summary>
        public double[] GetNoData()
        {
            int bands = _srcDs.RasterCount;
            double[] retVal = new double[bands];
            for (int i = 0; i < bands; ++i)
            {
                using (Band b = _srcDs.GetRasterBand(i + 1))
                {
                    b.GetNoDataValue(out retVal[i], out int hasNdv);
                    if (hasNdv == 0)
                    {
                        retVal[i] = double.NaN;
                    }
                }
            }
            return retVal;
        }

        /// <summary>
        /// Converts the band's nodata value to T. Integer types are rounded and checked against T's
        /// range first. For example, -9999.4 as short gives -9999, while 300 as byte returns false.
        /// Types not listed here, such as ushort or uint, return false. bandIndex is one-based, and
        /// every call queries all bands.
        /// </summary>
        public bool TryGetNoData<T>(int bandIndex, out T ndv) where T: struct
        {
            var ndvs = GetNoData();
            double val = ndvs[bandIndex - 1];
            if (double.IsNaN(val))
            {
                ndv = default(T);
                return false;
            }
            Type type = typeof(T);
            if (type == typeof(double))
            {
                ndv = (T)(object)(double)(val);
                return true;
            }
            if (type == typeof(int))
            {
                double rounded = Math.Round(val);
                if (rounded < int.MinValue || rounded > int.MaxValue)
                {
                    ndv = default(T);
                    return false;
                }
                ndv = (T)(object)(int)rounded;
                return true;
            }
            if (type == typeof(short))
            {
                double rounded = Math.Round(val);
                if (rounded < short.MinValue || rounded > short.MaxValue)
                {
                    ndv = default(T);
                    return false;
                }
                ndv = (T)(object)(short)rounded;
                return true;
            }
            if (type == typeof(byte))
            {
                double rounded = Math.Round(val);
                if (rounded < byte.MinValue || rounded > byte.MaxValue)
                {
                    ndv = default(T);
                    return false;
                }
                ndv = (T)(object)(byte)rounded;
                return true;
            }
            if (type == typeof(long))
            {
                double rounded = Math.Round(val);
                if (rounded < long.MinValue || rounded > long.MaxValue)
                {
                    ndv = default(T);
                    return false;
                }
                ndv = (T)(object)(long)rounded;
                return true;
            }
            if (type == typeof(float))
            {
                if (val < float.MinValue || val > float.MaxValue)
                {
                    ndv = default(T);
                    return false;
                }
                ndv = (T)(object)(float)val;
                return true;
            }
            ndv = default(T);
            return false;
        }

        /// <summary>
        /// Unit strings per band as GDAL reports them; entry i belongs to band i+1.
        /// </summary>
        public string[] GetUnitType()
        {
            int bands = _srcDs.RasterCount;
            string[] retVal = new string[bands];
            for (int i = 0; i < bands; ++i)
            {
                using (Band b = _srcDs.GetRasterBand(i + 1))
                {
                    retVal[i] = b.GetUnitType();
                }
            }
            return retVal;
        }

        /// <summary>
        /// Returns colour table entries as four bytes each, or null when the band has no table or
        /// it has more entries than the limit. Components are used as they are when every entry
        /// fits 0–255. Otherwise every component is rescaled from the 0–65535 range.
        /// </summary>
        public Tuple<byte, byte, byte, byte>[] GetColorMap(int band)
        {
            ValidateBandIndex(band);
            using (Band b = _srcDs.GetRasterBand(band))
            {
                var colors = b.GetRasterColorTable();
                if (colors == null)
                {
                    return null;
                }
                int count = colors.GetCount();
                if (count > 0xA00000) //Too many colors
                {
                    return null;
                }
                bool is8Bit = true;
                Tuple<byte, byte, byte, byte>[] retVal = new Tuple<byte, byte, byte, byte>[count];
                for (int i = 0; i < count; ++i)
                {
                    var color = colors.GetColorEntry(i);
                    if (color.c1 < 0 || color.c1 > 255 ||
                        color.c2 < 0 || color.c2 > 255 ||
                        color.c3 < 0 || color.c3 > 255 ||
                        color.c4 < 0 || color.c4 > 255)
                    {
                        is8Bit = false;
                        break;
                    }
                    byte c1 = (byte)color.c1;
                    byte c2 = (byte)color.c2;
                    byte c3 = (byte)color.c3;
                    byte c4 = (byte)color.c4;

                    retVal[i] = new Tuple<byte, byte, byte, byte>(c1, c2, c3, c4);
                }
                if (is8Bit)
                {
                    return retVal;
                }
                float ff = ushort.MaxValue;
                for (int i = 0; i < count; ++i)
                {
                    var color = colors.GetColorEntry(i);
                    // Scales a 16-bit component to 8 bits: 65535 becomes 255, and 32768 becomes
                    // 255 × 32768 / 65535 ≈ 127.5, which rounds to 128.
                    byte c1 = (byte)Math.Round(byte.MaxValue * (ushort)color.c1 / ff);
                    byte c2 = (byte)Math.Round(byte.MaxValue * (ushort)color.c2 / ff);
                    byte c3 = (byte)Math.Round(byte.MaxValue * (ushort)color.c3 / ff);
                    byte c4 = (byte)Math.Round(byte.MaxValue * (ushort)color.c4 / ff);

                    retVal[i] = new Tuple<byte, byte, byte, byte>(c1, c2, c3, c4);
                }
                return retVal;
            }
        }

        /// <summary>
        /// The band's natural block (tile or strip) size in pixels. CreateBandXML writes it into
        /// VRT source properties.
        /// </summary>
        public void GetBlockSize(int bandIndex, out int blockXSize, out int blockYSize)
        {
            using (Band b = _srcDs.GetRasterBand(bandIndex))
            {
                b.GetBlockSize(out blockXSize, out blockYSize);
            }
        }

        /// <summary>
        /// A non-null projection set here is returned by GetProjection in place of the file's own.
        /// Setting null brings back the native projection.
        /// </summary>
        public void SetOverrideProjection(Projection prj)
        {
            _overwrittenProjection = prj;
        }

        /// <summary>
        /// Precedence: the override, then the cached native projection, then the dataset's WKT. The
        /// parsed result is cached in _nativeProjection, so the file is only parsed once.
        /// </summary>
        public Projection GetProjection()
        {
            if (_overwrittenProjection != null)
            {
                return _overwrittenProjection;
            }
            if (_nativeProjection != null)
            {
                return _nativeProjection;
            }
            string gdalProjection = _srcDs.GetProjectionRef();
            if (gdalProjection != null)
            {
                OSGeo.OSR.SpatialReference projection = new OSGeo.OSR.SpatialReference(null);
                projection.ImportFromWkt(ref gdalProjection);
                try
                {
                    // A trial export to PROJ.4 detects WKT that uses ESRI names for Lambert
                    // Conformal Conic or Albers. In those two cases the reference is converted
                    // from ESRI form before use; any other export error is ignored and the
                    // reference is used as it is.
                    projection.ExportToProj4(out string _);
                }
                catch (Exception e)
                {
                    if (e.Message == "No translation for Lambert_Conformal_Conic to PROJ.4 format is known.")
                    {
                        projection.MorphFromESRI();
                    }
                    if (e.Message == "No translation for Albers to PROJ.4 format is known.")
                    {
                        projection.MorphFromESRI();
                    }
                }
                // The Projection is built before the SpatialReference is released, and the cached
                // copy is then returned.
                _nativeProjection = new Projection(projection);
                projection.Dispose();
                return _nativeProjection;
            }

            return null;
        }
        public Extent GetFullNativeExtents()
        {
            return Projector.GetCorners(_srcDs);
        }

        /// <summary>
        /// Native grid definition: the full extent with the dataset's row and column counts.
        /// </summary>
        public RasterDefinition GetNativeRaster()
        {
            return new RasterDefinition(GetFullNativeExtents(), PixelsTall, PixelsWide);
        }

        /// <summary>
        /// Bounding box of the full extent after projection into DestProjection. It needs a
        /// detected or overridden source projection.
        /// </summary>
        public Extent GetProjectedExtents(Projection DestProjection)
        {
            Extent bbox = GetFullNativeExtents();
            Projection srcProj = GetProjection();
            if (srcProj == null)
            {
                throw new Exception("Source projection not detected. Please use OverwriteProjection.");
            }
            return Projector.GetBoundingBox(bbox, srcProj, DestProjection);
        }

        /// <summary>
        /// Shrinks the full extent by the whole cells outside an inclusive pixel range. Example:
        /// 100 columns of 10 units with Left 10 and Right 19 move the left edge in by 100 and the
        /// right edge in by 10 × (100 − 19 − 1) = 800, leaving 100 units, which is 10 columns.
        /// </summary>
        public Extent GetNativeExtents(PixelRange pixelBBox)
        {
            double cellSizeX = GetCellSizeX();
            double cellSizeY = GetCellSizeY();
            Extent ret = GetFullNativeExtents();
            ret = ret.ExtendLeft(-1 * cellSizeX * pixelBBox.Left);
            ret = ret.ExtendRight(-1 * cellSizeX * (PixelsWide - pixelBBox.Right - 1));
            ret = ret.ExtendUp(-1 * cellSizeY * pixelBBox.Top);
            ret = ret.ExtendDown(-1 * cellSizeY * (PixelsTall - pixelBBox.Bottom - 1));
            return ret;
        }

        public PixelRange GetPixelCorners(Extent bbox)
        {
            return GetNativeRaster().GetPixelRange(bbox);
        }
        /// <summary>
        /// Projects the destination extent's bounding box into the native system first, then
        /// converts it to native pixels.
        /// </summary>
        public PixelRange GetPixelCorners(Extent destExtent, Projection destProj)
        {
            Extent nativeExtent = Projector.GetBoundingBox(destExtent, destProj, GetProjection());
            return GetPixelCorners(nativeExtent);
        }

        /// <summary>
        /// The whole raster as an inclusive range whose last indices are PixelsTall-1 and
        /// PixelsWide-1.
        /// </summary>
        public PixelRange GetPixelCorners()
        {
            return new PixelRange(0, PixelsTall - 1, 0, PixelsWide - 1);
        }

        /// <summary>
        /// Order matters. The dataset goes before the driver and before the virtual file it reads,
        /// and the pin is freed last so the array does not move while the dataset still exists.
        /// </summary>
        public void Dispose()
        {
            _srcDs.Dispose();
            _srcDrv.Dispose();
            _memoryFile?.Dispose();
            if (_pin.IsAllocated)
            {
                _pin.Free();
            }
        }

        /// <summary>
        /// Gives each warped read its own temporary GeoTIFF name. TempDirectory is joined without a
        /// separator, so it must end with one.
        /// </summary>
        void NextTemp()
        {
            _cropTempFile = Geospatial.GDALAssist.GDALSetup.TempDirectory + @"CroppedPicture" + Guid.NewGuid().ToString() + ".tif";
        }


        /// <summary>
        /// Band metadata key under which BuildMultibandVRT stores band times and
        /// TryParseDatetimesPerBand reads them.
        /// </summary>
        const string VrtTimestampTag = "Timestamp";
        string _cropTempFile;
        /// <summary>
        /// The virtual file behind a FromMemory raster. It must outlive _srcDs.
        /// </summary>
        VirtualFile _memoryFile;
        /// <summary>
        /// Pin on the managed array behind a MEM dataset. It is allocated only by the array
        /// constructors and freed in Dispose.
        /// </summary>
        GCHandle _pin;
        Dataset _srcDs;
        Driver _srcDrv;
        /// <summary>
        /// When set, this replaces the file's projection in GetProjection.
        /// </summary>
        Projection _overwrittenProjection;
        /// <summary>
        /// Lazy cache of the projection read from the file.
        /// </summary>
        Projection _nativeProjection;

        /// <summary>
        /// Wraps a managed 2D array as a single-band raster and gives it a north-up georeference.
        /// The pin taken in OpenMemoryRaster is kept in _pin until Dispose.
        /// </summary>
        void InitializeMemoryDataset<T>(T[,] array, double minX, double maxY, double cellSize, Projection proj = null) where T : struct
        {
            if (!GDALSetup.IsInitialized)
            {
                throw new Exception("GDALSetup not initialized.");
            }
            if(array == null)
            {
                throw new ArgumentNullException(nameof(array));
            }
            Filename = "";
            _srcDs = OpenMemoryRaster(array, out _pin);
            if (_srcDs == null)
            {
                throw new Exception("In-memory dataset was not successfully created.");
            }
            _srcDrv = _srcDs.GetDriver();
            if (_srcDrv == null)
            {
                throw new Exception("Driver could not be opened, GDAL may not support this format.");
            }
            // The geotransform puts the origin at the top-left corner, uses square cells and has a
            // negative Y step, so rows run southward. Example: minX 500, maxY 1000, cellSize 10
            // and 20 rows give a bottom edge at 800.
            double[] geoTransform = new double[6]
            {
                minX, cellSize, 0,
                maxY, 0, -cellSize
            };
            _srcDs.SetGeoTransform(geoTransform);
            if (proj != null)
            {
                // The projection is written as WKT only when given; otherwise the dataset has no
                // spatial reference and GetProjection may not yield one.
                proj.GetSRS().ExportToWkt(out string wkt, null);
                _srcDs.SetProjection(wkt);
            }
        }

        /// <summary>
        /// Flat-array version: the array must hold width × height values in row order, a length
        /// OpenMemoryRaster checks.
        /// </summary>
        void InitializeMemoryDataset<T>(T[] array, int width, int height, double minX, double maxY, double cellSize, Projection proj = null) where T : struct
        {
            if (!GDALSetup.IsInitialized)
            {
                throw new Exception("GDALSetup not initialized.");
            }
            if (array == null)
            {
                throw new ArgumentNullException(nameof(array));
            }
            Filename = "";
            _srcDs = OpenMemoryRaster(array, width, height, out _pin);
            if (_srcDs == null)
            {
                throw new Exception("In-memory dataset was not successfully created.");
            }
            _srcDrv = _srcDs.GetDriver();
            if (_srcDrv == null)
            {
                throw new Exception("Driver could not be opened, GDAL may not support this format.");
            }
            double[] geoTransform = new double[6]
            {
                minX, cellSize, 0,
                maxY, 0, -cellSize
            };
            _srcDs.SetGeoTransform(geoTransform);
            if (proj != null)
            {
                proj.GetSRS().ExportToWkt(out string wkt, null);
                _srcDs.SetProjection(wkt);
            }
        }

        /// <summary>
        /// Opens the file just long enough to read its extent, then releases it.
        /// </summary>
        public static Extent GetFullNativeExtents(string filename)
        {
            using (var ds = new GDALRaster(filename))
            {
                return ds.GetFullNativeExtents();
            }
        }

        /// <summary>
        /// Rewrites a raster as a tiled, DEFLATE-compressed GeoTIFF and then adds averaged
        /// overviews. Overview levels are powers of two, doubling until they reach the larger of
        /// width/256 and height/256, truncated. Example: 3000×1000 gives 11 and levels 2 4 8 16. A
        /// raster no larger than 256 pixels on either side gets no overviews.
        /// </summary>
        public static void ExportToGoodTiff(string fileInput, string TiffFileOut)
        {
            Executables.GdalTranslate("-of GTIFF -co COMPRESS=DEFLATE -co TILED=YES \"" + fileInput + "\" \"" + TiffFileOut + "\"", out _, out _);
            int max = 0;
            using (var ds = new GDALRaster(TiffFileOut))
            {
                max = (int)Math.Max((double)ds.PixelsWide / 256, (double)ds.PixelsTall / 256);
            }
            string optionString = "-r average --config COMPRESS_OVERVIEW DEFLATE \"" + TiffFileOut + "\" ";
            int listVal = 1;
            while (listVal < max)
            {
                listVal *= 2;
                optionString += listVal.ToString() + " ";
            }
            if (listVal != 1)
            {
                Executables.GdalAddo(optionString, out _, out _);
            }
        }
        /// <summary>
        /// GDAL's file list for the dataset; for a VRT this includes the VRT itself and its
        /// sources.
        /// </summary>
        public static string[] GetVRTSources(string vrtfile)
        {
            using (GDALRaster ds = new GDALRaster(vrtfile))
            {
                return ds._srcDs.GetFileList();
            }
        }
        /// <summary>
        /// Stores a default histogram on band 1. The file is opened for update so the change can be
        /// written.
        /// </summary>
        public static void SetHistogram(string filename, double min, double max, int[] buckets)
        {
            using (GDALRaster ds = new GDALRaster(filename, Access.GA_Update))
            {
                ds._srcDs.GetRasterBand(1).SetDefaultHistogram(min, max, buckets.Length, buckets);
            }
        }
        /// <summary>
        /// Computes band 1's histogram between min and max into numbuckets buckets, reporting
        /// progress through reporter when one is given.
        /// </summary>
        public static void GetHistogram(string filename, double min, double max, int numbuckets, out int[] buckets, ProgressReporter reporter)
        {
            using (GDALRaster ds = new GDALRaster(filename))
            {
                var del = GetGDALProgressDelegate(reporter);
                buckets = new int[numbuckets];
                ds._srcDs.GetRasterBand(1).GetHistogram(min, max, numbuckets, buckets, 0, 0, del, null);
            }
        }
        /// <summary>
        /// Turns GDAL's 0–1 completion fraction into a whole percentage. Returning 1 tells GDAL to
        /// go on. A null reporter gives a null delegate, so no callback is made.
        /// </summary>
        static OSGeo.GDAL.Gdal.GDALProgressFuncDelegate GetGDALProgressDelegate(ProgressReporter reporter)
        {
            if (reporter == null)
            {
                return null;
            }
            Gdal.GDALProgressFuncDelegate del = delegate (double complete, IntPtr msg, IntPtr data)
            {
                reporter.ReportProgress((int)(complete * 100));
                return 1;
            };

            return del;
        }
        /// <summary>
        /// Reads band 1's stored default histogram without forcing a new computation. For files
        /// ending in ".vrt" (lower case only), the bucket counts are then replaced by the
        /// '|'-separated HistCounts of the first band's first HistItem in the XML. Non-numeric
        /// counts are skipped, and a missing element leaves GDAL's buckets in place.
        /// </summary>
        public static void ReadCurrentHistogram(string filename, out double Min, out double Max, out int[] Buckets, ProgressReporter reporter)
        {
            using (GDALRaster rs = new GDALRaster(filename))
            {
                var del = GetGDALProgressDelegate(reporter);
                rs._srcDs.GetRasterBand(1).GetDefaultHistogram(out Min, out Max, out _, out Buckets, 0, del, null);
                if (Path.GetExtension(filename) == ".vrt")
                {
                    XElement node = XElement.Load(filename).Element("VRTRasterBand");
                    if (node == null)
                    {
                        return;
                    }
                    XElement node2 = node.Element("Histograms");
                    if (node2 == null)
                    {
                        return;
                    }
                    XElement node3 = node2.Element("HistItem");
                    if (node3 == null)
                    {
                        return;
                    }
                    XElement node4 = node3.Element("HistCounts");
                    if (node4 == null)
                    {
                        return;
                    }
                    string[] cntArray = node4.Value.Split(new char[] {'|' }, StringSplitOptions.RemoveEmptyEntries);
                    var list = new List<int>();
                    foreach (string cnt in cntArray)
                    {
                        int val = 0;
                        if(int.TryParse(cnt, out val))
                        {
                            list.Add(val);
                        }
                    }
                    Buckets = list.ToArray();
                }
            }
        }
        /// <summary>
        /// Band 1 statistics. With ForceCompute, the file is opened for update and GDAL is forced
        /// to compute; otherwise only stored values are requested. If that throws, a read-only,
        /// non-forced request is tried. If that also fails, all four outputs are NaN.
        /// </summary>
        public static void GetStats(string filename, out double Min, out double Max, out double Mean, out double Stddev, bool ForceCompute = false)
        {
            int gdalApprox = ForceCompute ? 1 : 0;
            Access access = ForceCompute ? Access.GA_Update : Access.GA_ReadOnly;
            try
            {
                using (GDALRaster ds = new GDALRaster(filename, access))
                {
                    Band b = ds._srcDs.GetRasterBand(1);
                    if (b == null)
                    {
                        Min = double.NaN;
                        Max = double.NaN;
                        Mean = double.NaN;
                        Stddev = double.NaN;
                    }
                    else
                    {
                        b.GetStatistics(0, gdalApprox, out Min, out Max, out Mean, out Stddev);
                    }
                }
            }
            catch
            {
                try
                {
                    using (GDALRaster ds = new GDALRaster(filename, Access.GA_ReadOnly))
                    {
                        ds._srcDs.GetRasterBand(1).GetStatistics(0, 0, out Min, out Max, out Mean, out Stddev);
                    }
                }
                catch
                {
                    Min = double.NaN;
                    Max = double.NaN;
                    Mean = double.NaN;
                    Stddev = double.NaN;
                }
            }
        }
        /// <summary>
        /// Writes band 1 statistics; the file must be writable.
        /// </summary>
        public static void SetStats(string filename, double Min, double Max, double Mean, double Stddev)
        {
            using (GDALRaster ds = new GDALRaster(filename, Access.GA_Update))
            {
                ds._srcDs.GetRasterBand(1).SetStatistics(Min, Max, Mean, Stddev);
            }
        }

        /// <summary>
        /// Static helpers for a file's projection and geotransform; each hands the work to the
        /// Metadata class.
        /// </summary>
        public static Projection GetProjection(string filename) => Metadata.GetProjectionInfo(filename);
        public static void SetProjection(string filename, Projection projection) => Metadata.SetProjectionInfo(filename, projection);
        public static double[] GetLocation(string filename) => Metadata.GetLocationInfo(filename);
        public static void SetLocation(string filename, double[] geoTransform) => Metadata.SetLocationInfo(filename, geoTransform);
        public static void SetLocation(string filename, RasterDefinition rdef) => Metadata.SetLocationInfo(filename, rdef.MinX, rdef.MaxY, rdef.CellSize);

        /// <summary>
        /// Copies projection WKT and the six-value geotransform from one file to another. Raster
        /// sizes are not compared, so toFile takes the same origin and pixel size whatever its
        /// dimensions.
        /// </summary>
        public static void TransferProjectionInformation(string fromFile, string toFile)
        {
            using (GDALRaster fromRas = new GDALRaster(fromFile, Access.GA_ReadOnly))
            {
                using (GDALRaster toRas = new GDALRaster(toFile, Access.GA_Update))
                {
                    string proj = fromRas._srcDs.GetProjection();
                    toRas._srcDs.SetProjection(proj);
                    double[] geotransform = new double[6];
                    fromRas._srcDs.GetGeoTransform(geotransform);
                    toRas._srcDs.SetGeoTransform(geotransform);
                }
            }
        }

        /// <summary>
        /// Builds a VRT from the first file with gdalbuildvrt, then appends every band of each
        /// further file. Bands get consecutive numbers after the highest one gdalbuildvrt wrote.
        /// Example: a 2-band first file followed by two 3-band files gives bands 1–2, 3–5 and 6–8.
        /// An empty list does nothing.
        /// </summary>
        public static void BuildMultibandVRT(IList<string> filenames, string outputFilename)
        {
            if (filenames.Count == 0)
            {
                return;
            }
            string outputFileFolder = Path.GetDirectoryName(outputFilename);
            string firstFile = filenames[0];
            Executables.GdalBuildVRT(outputFilename.InDoubleQuotes() + " " + SanitizeForGDAL(firstFile), out _, out _);
            var xdoc = XElement.Load(outputFilename);
            // The next band number is one more than the last band element's number.
            int count = xdoc.Elements("VRTRasterBand").ToList().Select(b => int.Parse(b.Attribute("band").Value)).ToList().Last();
            count += 1;
            using (var collection = new GdalRasterCollection())
            {
                for (int j = 1; j < filenames.Count; ++j)
                {
                    var newElements = CreateBandXML(new DatasetIdentifier(filenames[j]), outputFilename, collection);
                    foreach (var newBand in newElements)
                    {
                        newBand.SetAttributeValue("band", count);
                        xdoc.Add(newBand);
                        ++count;
                    }
                }
            }
            xdoc.Save(outputFilename);
        }

        /// <summary>
        /// Stores each pair's time as "yyyy-MM-dd HH:mm:ss" under the Timestamp key, in band order,
        /// and then builds the VRT. A dictionary supplied by the caller is changed in place,
        /// gaining that key.
        /// </summary>
        public static void BuildMultibandVRT(IList<Tuple<BandIdentifier, DateTime>> fileBandPairs, string outputFilename, Dictionary<string, List<string>> bandMetadata = null, GdalRasterCollection collection = null, ProgressReporter prog = null)
        {
            if (bandMetadata is null)
            {
                bandMetadata = new Dictionary<string, List<string>>();
            }
            bandMetadata[VrtTimestampTag] = fileBandPairs.Select(tup3 => tup3.Item2.ToString("yyyy-MM-dd HH:mm:ss")).ToList();
            BuildMultibandVRT(fileBandPairs.Select(tup3 => tup3.Item1).ToList(), outputFilename, bandMetadata, collection, prog);
        }

        /// <summary>
        /// Builds a VRT holding one chosen band from each entry, in list order. Every list in
        /// bandMetadata needs at least bands.Count items: item i is written as the MDI value on
        /// output band i+1. Returns false, with an error sent to prog, when the list is empty, the
        /// output is not created, or any exception occurs.
        /// </summary>
        public static bool BuildMultibandVRT(IList<BandIdentifier> bands, string outputFilename, Dictionary<string, List<string>> bandMetadata = null, GdalRasterCollection collection = null, ProgressReporter prog = null)
        {
            try
            {
                if (bands.Count == 0)
                {
                    return false;
                }
                if (prog is null)
                {
                    prog = ProgressReporter.None();
                }
                bool ownCollection;
                if (collection is null)
                {
                    ownCollection = true;
                    collection = new GdalRasterCollection();
                }
                else
                {
                    ownCollection = false;
                }

                string outputFileFolder = Path.GetDirectoryName(outputFilename);
                var firstBand = bands[0];
                if (!File.Exists(firstBand.Dataset.Filename))
                {
                    throw new Exception("Input file " + firstBand.Dataset.Filename.InDoubleQuotes() + " does not exist.");
                }
                // The first band goes through gdalbuildvrt with -b, so the VRT's georeference and
                // size come from that source. Any error output is reported as a warning, not as a
                // failure.
                Executables.GdalBuildVRT("-b " + firstBand.BandIndex + " " + outputFilename.InDoubleQuotes() + " " + firstBand.Dataset.CLISafeConnectionString, out _, out string error);
                if (!string.IsNullOrEmpty(error))
                {
                    prog.ReportWarning(error);
                }
                if (!File.Exists(outputFilename))
                {
                    prog.ReportError("Output file " + outputFilename + " could not be created.");
                    return false;
                }
                var xdoc = XElement.Load(outputFilename);
                // Band 1 is the single VRTRasterBand gdalbuildvrt wrote, and metadata item 0
                // belongs to it.
                var rasterBand = xdoc.Element("VRTRasterBand");
                if (rasterBand == null)
                {
                    prog.ReportError("Error generating VRT XML.");
                    return false;
                }

                if(bandMetadata != null)
                {
                    XElement metaElement = new XElement("Metadata");
                    rasterBand.Add(metaElement);
                    foreach (var entry in bandMetadata)
                    {
                        XElement mdi = new XElement("MDI");
                        metaElement.Add(mdi);
                        mdi.SetAttributeValue("key", entry.Key);
                        mdi.SetValue(entry.Value[0]);
                    }
                }

                int count = 2;
                for (int i = 1; i < bands.Count; ++i)
                {
                    var band = bands[i];
                    // CreateBandXML describes every band of the source; only the element for the
                    // requested one-based band is used.
                    XElement newBand = CreateBandXML(band.Dataset, outputFilename, collection)[band.BandIndex - 1];
                    if (bandMetadata != null)
                    {
                        XElement metaElement = new XElement("Metadata");
                        newBand.Add(metaElement);
                        foreach (var entry in bandMetadata)
                        {
                            XElement mdi = new XElement("MDI");
                            metaElement.Add(mdi);
                            mdi.SetAttributeValue("key", entry.Key);
                            mdi.SetValue(entry.Value[i]);
                        }
                    }
                    // Band numbers continue from 2, matching position i+1 in the list.
                    newBand.SetAttributeValue("band", count);
                    xdoc.Add(newBand);
                    ++count;
                }
                xdoc.Save(outputFilename);
                if (ownCollection)
                {
                    collection.Dispose();
                }
                return true;
            }
            catch(Exception e)
            {
                prog.ReportError("Unknown exception: " + e.Message);
                return false;
            }
        }

        /// <summary>
        /// Prepares a name for the command line. Existing files, paths starting with '.', drive
        /// paths like "C:\" or "C:/", and names without ':' are quoted. Names already in quotes are
        /// left alone. Anything else containing a colon, or shorter than three characters, is
        /// returned unchanged.
        /// </summary>
        static string SanitizeForGDAL(string filename)
        {
            if (File.Exists(filename))
            {
                return filename.InDoubleQuotes();
            }
            if(filename.StartsWith("\"") && filename.EndsWith("\""))
            {
                return filename;
            }
            if(filename.Length >= 3)
            {
                if (filename.StartsWith("."))
                {
                    return filename.InDoubleQuotes();
                }
                if(filename[1] == ':')
                {
                    if(filename[2] == '/' || filename[2] == '\\')
                    {
                        return filename.InDoubleQuotes();
                    }
                }
                if(!filename.Contains(":"))
                {
                    return filename.InDoubleQuotes();
                }
            }
            return filename;
        }

        /// <summary>
        /// Builds one VRTRasterBand element per band of the dataset, each mapping the whole source
        /// onto the same pixel area with its data type, nodata and block size. The caller must set
        /// the "band" attribute. The raster is acquired from collection, which owns it and releases
        /// it.
        /// </summary>
        private static List<XElement> CreateBandXML(DatasetIdentifier id, string pathRelativeFrom, GdalRasterCollection collection)
        {
            string relConString = id.GetRelativeConnectionString(pathRelativeFrom);
            // The source path is marked relative to the VRT when GetRelativeConnectionString
            // changed it.
            bool relativeToVrt = relConString != id.ConnectionString;
            List<XElement> retVal = new List<XElement>();
            var raster = collection.Acquire(id);
            int rasterCount = raster.GetBandCount();
            var bandTypes = raster.BandDataType_FriendlyName();
            var noData = raster.GetNoData();

            for (int i = 0; i < rasterCount; ++i)
            {
                XElement sourceTemp = new XElement("VRTRasterBand");
                sourceTemp.SetAttributeValue("dataType", bandTypes[i]);
                // A band with no nodata value has NaN here, and that NaN is written as its text
                // form.
                XElement noDataValue = new XElement("NoDataValue", noData[i]);
                sourceTemp.Add(noDataValue);
                XElement complexSource = new XElement("ComplexSource");
                sourceTemp.Add(complexSource);
                XElement xSourceFile = new XElement("SourceFilename", relConString);
                complexSource.Add(xSourceFile);
                xSourceFile.SetAttributeValue("relativeToVRT", (relativeToVrt ? "1" : "0"));
                XElement xSourceBand = new XElement("SourceBand", (i + 1).ToString());
                complexSource.Add(xSourceBand);
                XElement xSourceProperties = new XElement("SourceProperties");
                complexSource.Add(xSourceProperties);
                xSourceProperties.SetAttributeValue("RasterXSize", raster.PixelsWide);
                xSourceProperties.SetAttributeValue("RasterYSize", raster.PixelsTall);
                xSourceProperties.SetAttributeValue("DataType", bandTypes[i]);
                raster.GetBlockSize(i + 1, out int blockXSize, out int bloxkYSize);
                xSourceProperties.SetAttributeValue("BlockXSize", blockXSize);
                xSourceProperties.SetAttributeValue("BlockYSize", bloxkYSize);
                XElement xSourceRectSource = new XElement("SrcRect");
                complexSource.Add(xSourceRectSource);
                xSourceRectSource.SetAttributeValue("xOff", 0);
                xSourceRectSource.SetAttributeValue("yOff", 0);
                xSourceRectSource.SetAttributeValue("xSize", raster.PixelsWide);
                xSourceRectSource.SetAttributeValue("ySize", raster.PixelsTall);
                XElement xSourceRectDest = new XElement("DstRect");
                complexSource.Add(xSourceRectDest);
                xSourceRectDest.SetAttributeValue("xOff", 0);
                xSourceRectDest.SetAttributeValue("yOff", 0);
                xSourceRectDest.SetAttributeValue("xSize", raster.PixelsWide);
                xSourceRectDest.SetAttributeValue("ySize", raster.PixelsTall);
                XElement xSourceNoData = new XElement("NODATA", noData[i]);
                complexSource.Add(xSourceNoData);

                retVal.Add(sourceTemp);
            }
            return retVal;
        }

        /// <summary>
        /// Fills matchingCandidates with the candidates whose width, height, band-1 data type and
        /// extent (within 0.001) match keyFile. Each rejected or unreadable candidate is reported
        /// to reporter, and the scan goes on. If keyFile also appears among the candidates, it
        /// matches itself. A collection passed in is left open; one created here is disposed at the
        /// end.
        /// </summary>
        public static void FindMatchingFiles(string keyFile, IList<string> candidateFiles, out List<string> matchingCandidates, GdalRasterCollection collection=null, ProgressReporter reporter=null)
        {
            if (string.IsNullOrEmpty(keyFile))
            {
                throw new ArgumentNullException(nameof(keyFile));
            }
            if (candidateFiles == null)
            {
                throw new ArgumentNullException(nameof(candidateFiles));
            }
            matchingCandidates = new List<string>();
            if (candidateFiles.Count == 0)
            {
                return;
            }
            if (reporter is null)
            {
                reporter = ProgressReporter.None();
            }
            bool ownCollection;
            if(collection is null)
            {
                ownCollection = true;
                collection = new GdalRasterCollection();
            }
            else
            {
                ownCollection = false;
            }
            void PrintError(string compareFilename, string paramName, object baseVal, object newVal)
            {
                reporter.ReportError(compareFilename.InDoubleQuotes() + " rejected because " + paramName + " doesn't match base file. (" + baseVal.ToString() + " vs " + newVal.ToString() + ")");
            }
            // Each file's opened raster comes from the collection, so the key and candidate files
            // are all opened through it.
            var ds = collection.Acquire(keyFile);
            int pixelsWide = ds.PixelsWide;
            int pixelsTall = ds.PixelsTall;
            Type type = ds.GetDataType();
            Extent extent = ds.GetFullNativeExtents();
            for (int i = 0; i < candidateFiles.Count; ++i)
            {
                string on = candidateFiles[i];
                try
                {
                    GDALRaster nds = collection.Acquire(on);
                    if (nds.PixelsWide != pixelsWide)
                    {
                        PrintError(on, "Pixels Wide", nds.PixelsWide, pixelsWide);
                        continue;
                    }
                    if (nds.PixelsTall != pixelsTall)
                    {
                        PrintError(on, "Pixels Tall", nds.PixelsTall, pixelsTall);
                        continue;
                    }
                    Type ntype = nds.GetDataType();
                    if (ntype != type)
                    {
                        PrintError(on, "Data Type", ntype, type);
                        continue;
                    }
                    Extent nExtent = nds.GetFullNativeExtents();
                    if (!nExtent.ToleranceEquals(extent, 0.001))
                    {
                        PrintError(on, "Extent", nExtent, extent);
                        continue;
                    }
                    matchingCandidates.Add(on);
                }
                catch (Exception e)
                {
                    reporter.ReportError(on.InDoubleQuotes() + " could not be read. " + e.Message);
                    continue;
                }
            }
            if (ownCollection)
            {
                collection.Dispose();
            }
        }


        /// <summary>
        /// Greedily cuts the longer piece dimension until there are at least goalPieces pieces.
        /// Example: 1000×500 with a goal of 4 makes one vertical cut (pieces 500×500), then a
        /// horizontal cut on the tie, giving 2 wide by 2 tall. A goal of 1 or less gives 1×1.
        /// </summary>
        private static void GetOptimalCuts(int pixelsWide, int pixelsTall, int goalPieces, out int numPiecesWide, out int numPiecesTall)
        {
            int nVertSlices = 0;
            int nHorizSlices = 0;

            Func<int> totalPieces = () => (nVertSlices + 1) * (nHorizSlices + 1);
            Func<float> horizPieceLength = () => (pixelsWide / (nVertSlices + 1f));
            Func<float> vertPieceLength = () => (pixelsTall / (nHorizSlices + 1f));

            while (totalPieces() < goalPieces)
            {
                if (horizPieceLength() > vertPieceLength())
                {
                    ++nVertSlices;
                }
                else
                {
                    ++nHorizSlices;
                }
            }
            numPiecesWide = nVertSlices + 1;
            numPiecesTall = nHorizSlices + 1;
        }

        private static Dataset OpenMemoryRaster<T>(T[] arr, int width, int height, out GCHandle handle) where T : struct
        {
            if (arr == null)
            {
                throw new ArgumentNullException(nameof(arr));
            }
            // The MEM dataset reads width × height values from the pinned address, so a shorter
            // array is rejected before pinning.
            if(arr.Length != width * height)
            {
                throw new ArgumentException("Array is not the correct length.");
            }
            string dataTypeName = GetGDALTypeName<T>();
            // The dataset reads the memory at the array's address for as long as it is used, so the
            // array stays pinned: the caller keeps the handle and frees it after the dataset.
            handle = GCHandle.Alloc(arr, GCHandleType.Pinned);
            // The MEM connection string gives the pinned address with the width, height, band
            // count and type, so GDAL reads the array in place.
            string connectionString = "MEM:::DATAPOINTER=" + handle.AddrOfPinnedObject().ToString() + ",PIXELS=" + width.ToString() + ",LINES=" + height.ToString() + ",BANDS=1,DATATYPE=" + dataTypeName;
            return Gdal.OpenShared(connectionString, Access.GA_ReadOnly);
        }

        private static Dataset OpenMemoryRaster<T>(T[,] arr, out GCHandle handle) where T : struct
        {
            if (arr == null)
            {
                throw new ArgumentNullException(nameof(arr));
            }
            string dataTypeName = GetGDALTypeName<T>();
            handle = GCHandle.Alloc(arr, GCHandleType.Pinned);
            // A C# 2D array is stored row after row, so dimension 1 is the pixel count per line
            // and dimension 0 is the number of lines.
            string connectionString = "MEM:::DATAPOINTER=" + handle.AddrOfPinnedObject().ToString() + ",PIXELS=" + arr.GetLength(1).ToString() + ",LINES=" + arr.GetLength(0).ToString() + ",BANDS=1,DATATYPE=" + dataTypeName;
            return Gdal.OpenShared(connectionString, Access.GA_ReadOnly);
        }
        private static Dataset OpenMemoryRaster<T>(T[] arr, int width, int height, int bands, out GCHandle handle) where T : struct
        {
            if (arr == null)
            {
                throw new ArgumentNullException(nameof(arr));
            }
            // Multi-band version: the array must hold width × height values for each of the bands.
            if (arr.Length != width * height * bands)
            {
                throw new ArgumentException("Array is not the correct length.");
            }
            string dataTypeName = GetGDALTypeName<T>();
            handle = GCHandle.Alloc(arr, GCHandleType.Pinned);
            string connectionString = "MEM:::DATAPOINTER=" + handle.AddrOfPinnedObject().ToString() + ",PIXELS=" + width.ToString() + ",LINES=" + height.ToString() + ",BANDS=" + bands.ToString() + ",DATATYPE=" + dataTypeName;
            return Gdal.OpenShared(connectionString, Access.GA_ReadOnly);
        }

        /// <summary>
        /// Type names for the DATATYPE field of the MEM connection string; any other T throws
        /// NotSupportedException.
        /// </summary>
        private static string GetGDALTypeName<T>()
        {
            Type type = typeof(T);
            if (type == typeof(float))
            {
                return "Float32";
            }
            if (type == typeof(double))
            {
                return "Float64";
            }
            if (type == typeof(int))
            {
                return "Int32";
            }
            if (type == typeof(long))
            {
                return "Int64";
            }
            if (type == typeof(byte))
            {
                return "Byte";
            }
            if (type == typeof(short))
            {
                return "Int16";
            }
            throw new NotSupportedException();
        }
    }
}
