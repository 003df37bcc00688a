using Geospatial.Rasters;
using Utility;
using System;
using Geospatial.IO.Rasters;
using Geospatial.Transformers;
using Geospatial.Vectors;


namespace Geospatial.IO
{
    public class BandedRasterWriterConfig
    {
        public MultiBandRasterStorageConfiguration StorageConfiguration;
        public bool CreateOverviews;
        public Extent? SourceClip;
        public RasterDefinition? OverrideExportRaster;

        /// <summary>
        /// Goes through the virtual InitDefault so derived configs also reset their own fields.
        /// </summary>
        public static BandedRasterWriterConfig Default()
        {
            var v = new BandedRasterWriterConfig();
            v.InitDefault();
            return v;
        }

        protected virtual void InitDefault()
        {
            StorageConfiguration = MultiBandRasterStorageConfiguration.Tiled;
            SourceClip = null;
            OverrideExportRaster = null;
        }
    }


    public class TypedBandedRasterWriterConfig<T> : BandedRasterWriterConfig where T : unmanaged, IEquatable<T>
    {
        public T? OverrideSourceNoData;
        public T? DestinationNoData;

        /// <summary>
        /// Hides the base factory so the result has the derived type; InitDefault is the override
        /// and also clears the no-data values.
        /// </summary>
        public new static TypedBandedRasterWriterConfig<T> Default()
        {
            var v = new TypedBandedRasterWriterConfig<T>();
            v.InitDefault();
            return v;
        }


        /// <summary>
        /// Same as Default with only the destination no-data value set afterwards.
        /// </summary>
        public static TypedBandedRasterWriterConfig<T> Default(T dstNoData)
        {
            var d = Default();
            d.DestinationNoData = dstNoData;
            return d;
        }
       

        protected override void InitDefault()
        {
            base.InitDefault();
            OverrideSourceNoData = null;
            DestinationNoData = null;
        }
    }

    /// <summary>
    /// Interpolators with results scaled up to be written to uint16 types
    /// </summary>
    public class InterpolatedBandedRasterWriterConfig<T> : TypedBandedRasterWriterConfig<T> where T : unmanaged,  System.Numerics.IBinaryFloatingPointIeee754<T>
    {
        public T? ConvertScaleFactor;

        //values should be rounded, so the user can select the desired precision of the final output.
        //in NOAA rainfall data, this is 0.25 inch/10. By rounding during export, we add an extra degree of flexibility
        //for user to reduce the size of the file without sacrificing data quality.
        public RoundBase? RoundingBase;

        //round can take rounding intents that are not 5 and 10, like 0.5, 0.002 etc.
        public int RoundingDigits;

        /// <summary>
        /// Unlike the parent factories, this skips InitDefault, so StorageConfiguration keeps its
        /// zero value and RoundingDigits is 0.
        /// </summary>
        public new static InterpolatedBandedRasterWriterConfig<T> Default()
        {
            var d = new InterpolatedBandedRasterWriterConfig<T>();
            return d;
        }
    }

    public static class IResampleExportExtensions
    {
        public static void SaveAs<T>(this IResample<T> res, string filename, RasterDefinition rdef)
            where T : unmanaged, IEquatable<T>
        {
            TiffExportEngine.ExportWithOverviews(filename, res, rdef);
        }
    }
}
