/*
 * Extension methods that read an IRaster<T> into a flat array and build debug views from those
 * reads. Each read resamples with nearest-neighbour interpolation onto a raster definition derived
 * from the source. Read computes the target grid, CopyData reads the full pixel range, and
 * InMemory wraps that copy in a MemoryRaster. The DebugDisplayNoData overloads turn a raster or
 * resampler into a text map of no-data cells. The debug methods set
 * Constants.DEBUG_SERIALIZE_READS to true around their read and then put back its earlier value.
 */
using Geospatial.Vectors;
using System;
using System.Linq;
using System.Text;

namespace Geospatial.Rasters
{
    public static class IRasterExtensionMethods
    {
        /// <summary>
        /// The grid that is actually read comes from GetRegisteredRaster and is handed back in
        /// outRaster, so the caller knows how the returned array is laid out.
        /// </summary>
        public static T[] Read<T>(this IRaster<T> raster, Extent targetExtent, out RasterDefinition outRaster) where T : struct
        {
            var rDef = raster.RasterDefinition;
            outRaster = rDef.GetRegisteredRaster(targetExtent);

            return raster.Resample(new ResampleArgs(outRaster, InterpolationMode.Nearest));
        }

        public static T[] Read<T>(this IRaster<T> raster, PixelRange range) where T : struct
        {
            var rDef = raster.RasterDefinition;
            var outRaster = rDef.GetSubRaster(range);

            return raster.Resample(new ResampleArgs(outRaster, InterpolationMode.Nearest));
        }

        /// <summary>
        /// Reads every pixel of the raster's own definition, so the result is laid out exactly as
        /// RasterDefinition.
        /// </summary>
        public static T[] CopyData<T>(this IRaster<T> raster) where T : struct
        {
            return raster.Read(raster.RasterDefinition.FullRange());
        }

        public static MemoryRaster<T> InMemory<T>(this IRaster<T> raster) where T: struct, IEquatable<T>
        {
            return new MemoryRaster<T>(raster.RasterDefinition, raster.CopyData());
        }

        public static string DebugDisplayNoData<T>(this IResample<T> resampler, int pixelCount) where T : struct, IEquatable<T>
        {
            // Builds a grid over the resampler's ValidExtent sized by pixelCount, views the
            // resampler as a raster on it, and draws that raster.
            return resampler.AsRaster(RasterDefinition.ComputeRasterDefinition(resampler.ValidExtent, pixelCount)).DebugDisplayNoData<T>();
        }

        public static string DebugDisplayNoData<T>(this IRaster<T> raster) where T : struct, IEquatable<T>
        {
            if (raster.NoDataValue == null)
                return "This raster doesn't have a NoData value.";

            // A raster above 10000 cells returns a message instead of a map, and no data is read
            // in that case.
            if (raster.RasterDefinition.CellCount > 10000)
                return "Raster size exceeds maximum of 10000";

            var wasFalse = Constants.DEBUG_SERIALIZE_READS;
            Constants.DEBUG_SERIALIZE_READS = true;

            var rdef = raster.RasterDefinition;
            var sb = new System.Text.StringBuilder();
            var noDataValue = raster.NoDataValue.Value;
            var data = raster.CopyData();

            // Each raster row becomes one text line and each cell two characters, so a 3 by 4
            // raster yields three lines of eight characters.
            for (int i = 0; i < rdef.Rows; i++)
            {
                var sbldr = new StringBuilder();

                for (int j = 0; j < rdef.Cols; j++)
                {
                    var value = data[rdef.CellIndex(i, j)];

                    if (value.Equals(noDataValue))
                        sbldr.Append("--");
                    else
                        sbldr.Append("oo");
                }

                sb.AppendLine(sbldr.ToString());
            }

            Constants.DEBUG_SERIALIZE_READS = wasFalse;
            return sb.ToString();
        }

        public static Histogram DebugComputeHistogram(this IResample<float> resampler, int pixelCount, int binCount)
        {
            // Uses the same save, set and restore of DEBUG_SERIALIZE_READS as DebugDisplayNoData,
            // here around Histogram.ComputeTiled.
            var wasFalse = Constants.DEBUG_SERIALIZE_READS;
            Constants.DEBUG_SERIALIZE_READS = true;

            var ret = Histogram.ComputeTiled(resampler, pixelCount, binCount);

            Constants.DEBUG_SERIALIZE_READS = wasFalse;
            return ret;
        }
    }
}
