/*
 * Captures a snapshot of a raster's descriptive properties, read once from a GDALRaster at
 * construction: band count, file metadata, per-band timestamps and forecast issue times, units and
 * data type. ParseCollection builds one summary per file. It either opens and disposes each file
 * itself or reads rasters a GdalRasterCollection already holds and leaves them open.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using Utility.Progress;

namespace Geospatial.GDALAssist
{
    [DebuggerDisplay("{DebuggerDisplay}")]
    public class GdalRasterSummary
    {
        public string Filename { get; private set; }
        public int BandCount { get; private set; }
        public string ConnectionString { get; private set; }
        public Dictionary<string, string> FileMetadata { get; private set; }
        public DateTime[] BandTimestamps { get; }
        public string Units { get; set; }
        public DateTime[] ForecastIssueTimes { get; set; }
        public string DataType { get; set; }

        private string DebuggerDisplay => Path.GetFileName(Filename);

        /// <summary>
        /// ConnectionString is set to the same value as Filename.
        /// </summary>
        public GdalRasterSummary(GDALRaster gdr)
        {
            Filename = gdr.Filename;
            BandCount = gdr.GetBandCount();
            ConnectionString = gdr.Filename;
            FileMetadata = gdr.GetMetadataDictionary();
            BandTimestamps = gdr.TryParseDatetimesPerBand();
            ForecastIssueTimes = gdr.TryParseForecastIssueTimesPerBand();
            Units = gdr.TryParseUnits();
            DataType = gdr.TryParseDataType();
        }

        /// <summary>
        /// Uses the GDALRaster constructor, so an exception on one unreadable file ends the call
        /// and no list is returned.
        /// </summary>
        public static List<GdalRasterSummary> ParseCollection(IList<string> files)
        {
            var sums = new List<GdalRasterSummary>();
            foreach (var file in files)
            {
                using (var gdr = new GDALRaster(file))
                {
                    sums.Add(new GdalRasterSummary(gdr));
                }
            }
            return sums;
        }

        /// <summary>
        /// Order follows the dictionary's enumeration, not the order the files were added. The
        /// rasters stay open and owned by the collection.
        /// </summary>
        public static List<GdalRasterSummary> ParseCollection(GdalRasterCollection gdrc)
        {
            var sums = new List<GdalRasterSummary>();
            foreach (var kvp in gdrc.Rasters)
            {
                sums.Add(new GdalRasterSummary(kvp.Value));
            }
            return sums;
        }
    }
}
