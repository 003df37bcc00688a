/*
 * Presents a GDAL raster as an IBandedRaster of T. The constructor picks one of three sources: a
 * single GDALRaster that is kept, a pool from which a raster is taken for each call, or a
 * connection string that is opened and disposed on every call. Each public read first checks
 * _openOnDemand and then whether _gdr is null to pick the source, then forwards to a private
 * routine. Band count, no-data value and the native raster definition are read once at
 * construction. Profile indexes are zero-based and are turned into one-based GDAL band numbers.
 */
using OSGeo.GDAL;
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.Memory;
using Utility.Extensions;
using Geospatial.Vectors;
using Geospatial.Rasters;
namespace Geospatial.GDALAssist
{
    public class GdalBandedRaster<T> : IBandedRaster<T> where T : struct, IEquatable<T>
    {
        /// <summary>
        /// _gdrs is set only in pooled mode and _gdr only in single-raster mode. In on-demand mode
        /// both are null, which is why reads test _openOnDemand before testing _gdr.
        /// </summary>
        private readonly Pool<GDALRaster> _gdrs;
        private readonly GDALRaster _gdr;
        private readonly bool _openOnDemand;
        private readonly string _gdalConnectionString;
        #region Properties

        public int ProfileCount { get; private set; }

        public Extent ValidExtent { get; private set; }

        public T? NoDataValue { get; private set; }

        public RasterDefinition RasterDefinition { get; private set; }
        public bool CanResampleInParallel => false;

        #endregion

        #region Constructor
        public GdalBandedRaster(GDALRaster gdr)
        {
            _gdr = gdr;
            _openOnDemand = false;
            _gdalConnectionString = string.Empty;
            InitFrom(_gdr);
        }
        /// <summary>
        /// One raster is taken from the pool only for as long as it takes to read the metadata, and
        /// then it is given back.
        /// </summary>
        public GdalBandedRaster(Pool<GDALRaster> gdrs)
        {
            _gdrs = gdrs;
            _openOnDemand = false;
            _gdalConnectionString = string.Empty;
            using (var handle = gdrs.Acquire())
            {
                var gdr = handle.Data;

                InitFrom(gdr);
            }
        }
        /// <summary>
        /// The file is opened once to read metadata and then disposed. Every later read opens it
        /// again from the connection string.
        /// </summary>
        public GdalBandedRaster(string filename)
        {
            _gdalConnectionString = filename;
            _openOnDemand = true;

            using (var gdr = new GDALRaster(filename))
                InitFrom(gdr);
        }

        /// <summary>
        /// Only the first band's no-data value is used, and it applies to all bands. A NaN no-data
        /// value gives null, and so does any T that TryConvert can't handle.
        /// </summary>
        private void InitFrom(GDALRaster gdr)
        {
            ProfileCount = gdr.GetBandCount();

            var nodatas = gdr.GetNoData();
            var noData = nodatas[0];

            if (double.IsNaN(noData))
                NoDataValue = null;
            else
                NoDataValue = TryConvert(noData);

            RasterDefinition = gdr.GetNativeRaster();
            ValidExtent = RasterDefinition.Extent;
        }
        #endregion

        #region Methods

        /// <summary>
        /// T is boxed through object because a generic T can't be cast directly from double.
        /// Integer casts drop the fraction, so -9999.5 becomes -9999 as an int. Types other than
        /// the six listed give null.
        /// </summary>
        static T? TryConvert(double v)
        {
            var type = typeof(T);

            if (type == typeof(double))
                return (T)(object)v;
            else if (type == typeof(float))
                return (T)(object)(float)v;
            else if (type == typeof(long))
                return (T)(object)(long)v;
            else if (type == typeof(int))
                return (T)(object)(int)v;
            else if (type == typeof(short))
                return (T)(object)(short)v;
            else if (type == typeof(byte))
                return (T)(object)(byte)v;
            else
                return null;
        }

        /// <summary>
        /// In pooled mode a raster is taken from the pool for the call.
        /// </summary>
        public void GetProfile(int profileIndex, ref T[] outData)
        {
            // GDAL numbers bands from 1, so profileIndex 0 reads band 1.
            if (_openOnDemand)
            {
                using (var gdr = new GDALRaster(_gdalConnectionString))
                    gdr.ReadBand(profileIndex + 1, ref outData);
            }
            else if (_gdr == null)
            {
                using (var handle = _gdrs.Acquire())
                {
                    handle.Data.ReadBand(profileIndex + 1, ref outData);
                }
            }
            else
                _gdr.ReadBand(profileIndex + 1, ref outData);
        }

        public void Resample(ResampleArgs args, int profileIndex, ref T[] outData)
        {
            if (_openOnDemand)
            {
                using (var gdr = new GDALRaster(_gdalConnectionString))
                    ResampleInternal(gdr, args, profileIndex, ref outData);
            }
            else if (_gdr == null)
            {
                using (var handle = _gdrs.Acquire())
                {
                    ResampleInternal(handle.Data, args, profileIndex, ref outData);
                }
            }
            else
                ResampleInternal(_gdr, args, profileIndex, ref outData);
        }
        public void Resample(ResampleArgs args, ref T[,] outData)
        {
            if (_openOnDemand)
            {
                using (var gdr = new GDALRaster(_gdalConnectionString))
                    ResampleInternal(gdr, args, ref outData);
            }
            else if (_gdr == null)
            {
                using (var handle = _gdrs.Acquire())
                {
                    ResampleInternal(handle.Data, args, ref outData);
                }
            }
            else
                ResampleInternal(_gdr, args, ref outData);
        }

        private void ResampleInternal(GDALRaster gdr, ResampleArgs args, int pfIdx, ref T[] outData)
        {
            // When there is no no-data value, default(T) is passed to EnsureBuffer instead, which
            // is 0 for the numeric types.
            args.EnsureBuffer(ref outData, NoDataValue ?? default(T));

            PixelRange pr;
            gdr.ReadBand(pfIdx + 1, args.Raster, ref outData, out pr);
        }
        private void ResampleInternal(GDALRaster gdr, ResampleArgs args, ref T[,] outData)
        {
            // The buffer has one row per band and one column per cell of the requested raster.
            Utility.Buffers.EnsureArraySize(ref outData, ProfileCount, args.Raster.CellCount);
            PixelRange pr;
            gdr.ReadBands(args.Raster, ref outData, out pr);
        }


        /// <summary>
        /// Like GetProfile, the pooled mode takes a raster from the pool for the call.
        /// </summary>
        public T[,] SamplePoints(IList<Point> points)
        {
            if (_openOnDemand)
            {
                using (var gdr = new GDALRaster(_gdalConnectionString))
                   return SamplePointsInternal(gdr, points);
            }
            else if (_gdr == null)
            {
                using (var handle = _gdrs.Acquire())
                {
                    return SamplePointsInternal(handle.Data, points);
                }
            }
            else
                return SamplePointsInternal(_gdr, points);
        }

        /// <summary>
        /// Points outside the raster get the no-data value. mtx maps each point to its position
        /// among the points kept by Filter, or to -1 if it was dropped. For example, with points A,
        /// B, C where B lies outside, mtx is [0,-1,1], data has two columns, and each band's row
        /// becomes [data0, nd, data1].
        /// </summary>
        private T[,] SamplePointsInternal(GDALRaster gdr, IList<Point> points)
        {
            var rDef = gdr.GetNativeRaster();

            //Find which points are inside the raster.
            var pNdx = points.Filter(pt => rDef.Contains(pt), out var mtx);
            var idxs = pNdx.Select(pt => rDef.CellIndex(pt)).ToList();

            var data = gdr.ReadPixels<T>(idxs);

            //If last is not found, then they all were found.
            if (mtx[points.Count-1] == points.Count - 1)
                return data;

            //data likely has a smaller dimension than points to sample.
            //We need to populate the index locations in mtx.. and for all else fill with nodata.
            var nd = this.NoDataValue ?? default(T);
            // When a no-data value is missing, default(T) fills the slots of points that were
            // dropped.
            var rv = new T[ProfileCount, points.Count];

            for (var bandIdx = 0; bandIdx < ProfileCount; bandIdx++)
            {
                for (var pIdx = 0; pIdx < points.Count; pIdx++)
                {
                    var sIdx = mtx[pIdx];

                    if (sIdx == -1)
                        rv[bandIdx, pIdx] = nd;
                    else
                        rv[bandIdx, pIdx] = data[bandIdx, sIdx];
                }
            }

            return rv;
        }

        public T[] SamplePoints(IList<Point> points, int profileIndex)
        {
            if (_openOnDemand)
            {
                using (var gdr = new GDALRaster(_gdalConnectionString))
                    return SamplePointsInternal(gdr, points, profileIndex);
            }
            else if (_gdr == null)
            {
                using (var handle = _gdrs.Acquire())
                {
                    return SamplePointsInternal(handle.Data, points, profileIndex);
                }
            }
            else
                return SamplePointsInternal(_gdr, points, profileIndex);
        }

        /// <summary>
        /// Does the same as the all-bands version, but for one band, and returns a flat array with
        /// one value per point.
        /// </summary>
        private T[] SamplePointsInternal(GDALRaster gdr, IList<Point> points, int profileIndex )
        {
            var rDef = gdr.GetNativeRaster();

            //Find which points are inside the raster.
            var pNdx = points.Filter(pt => rDef.Contains(pt), out var mtx);
            var idxs = pNdx.Select(pt => rDef.CellIndex(pt)).ToList();

            var data = gdr.ReadPixels<T>(profileIndex + 1, idxs);

            //If last is not found, then they all were found.
            if (mtx[points.Count - 1] == points.Count - 1)
                return data;

            //data likely has a smaller dimension than points to sample.
            //We need to populate the index locations in mtx.. and for all else fill with nodata.
            var nd = this.NoDataValue ?? default(T);
            var rv = new T[points.Count];

            for (var pIdx = 0; pIdx < points.Count; pIdx++)
            {
                var sIdx = mtx[pIdx];

                if (sIdx == -1)
                    rv[pIdx] = nd;
                else
                    rv[pIdx] = data[sIdx];
            }

            return rv;
        }
        #endregion
    }
}
