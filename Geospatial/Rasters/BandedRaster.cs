/*
 * Exposes a set of same-sized float bands, held as lazily evaluated arrays over one shared
 * RasterDefinition, through a common banded raster interface. The type of those values can be
 * switched by a wrapper that runs every read through a Translator, and extension methods build
 * single-pixel reads, sums and type casts on top. Reads go through Resample, SamplePoints or
 * GetProfile on each band in turn, and multi-band results are laid out row per band in a 2D array.
 * Each band is only evaluated when a read asks for it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Utility;
using Utility.DataStructures;

namespace Geospatial.Rasters
{
    /// <summary>
    /// A raster with multiple spatial "bands". To be considered a spatial band, a value is associate
    /// with all pixels. Each band must have the same raster properties
    /// </summary>
    public partial class BandedRaster : IBandedRaster<float>
    {
        /// <summary>
        /// One entry per band; ProfileCount is simply this list's length, so valid profile indices
        /// run from 0 to Count - 1.
        /// </summary>
        protected readonly List<Any<float[]>> _data;
        public int ProfileCount => _data.Count;

        public Vectors.Extent ValidExtent => RasterDefinition.Extent;
        public RasterDefinition RasterDefinition { get; }

        /// <summary>
        /// Fixed at -9999 whatever the data holds; PiecewiseSum further down skips the same
        /// literal.
        /// </summary>
        public float? NoDataValue =>  -9999;

        public bool CanResampleInParallel { get; set; } = true;
        public List<Any<float[]>> Bands => _data;

        public BandedRaster(RasterDefinition raster, IList<Any<float[]>> data)
        {
            if (raster == null || data == null)
                throw new ArgumentNullException();

            RasterDefinition = raster;
            // The input list is copied into a new List, so later changes to the caller's list
            // don't add or remove bands here.
            _data = data.ToList();

            for (int i = 0; i < _data.Count; i++)
            {
                // Only bands that have already been evaluated are length-checked; a lazy band with
                // the wrong cell count is accepted here and fails later, if at all.
                var band = _data[i].ValueIfAlreadyEvaluated;
                if (band != null && band.Length != raster.CellCount)
                    throw new ArgumentException("Data provided doesn't match raster length.");
            }
        }

        public void Resample(ResampleArgs args, int profileIndex, ref float[] outData)
        {
            if (profileIndex < 0 || profileIndex >= ProfileCount)
            {
                throw new ArgumentOutOfRangeException(nameof(profileIndex));
            }

            var band = _data[profileIndex].Value;
            RasterOperations.Resample(RasterDefinition, band, args, ref outData);
        }
        /// <summary>
        /// Returns a [band, point] grid, with row i holding band i sampled at every point, missing
        /// values filled with NoDataValue.
        /// </summary>
        public float[,] SamplePoints(IList<Vectors.Point> points)
        {
            var output = new float[ProfileCount, points.Count];
            for (int i = 0; i < ProfileCount; i++)
            {
                var band = _data[i].Value;
                var vals = MemoryRaster<float>.SamplePoints(RasterDefinition, band, NoDataValue.GetValueOrDefault(), points);
                // BlockCopy works in bytes, so row i starts at i * points.Count * 4; with 5
                // points, band 2 lands at byte 40, element [2, 0].
                Buffer.BlockCopy(vals, 0, output, i * points.Count * sizeof(float), vals.Length * sizeof(float));
            }
            return output;
        }

        public float[] SamplePoints(IList<Vectors.Point> points, int profileIndex)
        {
            if (profileIndex < 0 || profileIndex >= ProfileCount)
            {
                throw new ArgumentOutOfRangeException(nameof(profileIndex));
            }

            var band = _data[profileIndex].Value;
            return MemoryRaster<float>.SamplePoints(RasterDefinition, band, NoDataValue.GetValueOrDefault(), points);
        }

        /// <summary>
        /// Fills outData as [band, cell] for the target raster in args, one band per row.
        /// </summary>
        public void Resample(ResampleArgs args, ref float[,] outData)
        {
            args.EnsureTimeSeriesBuffer(ref outData, ProfileCount, NoDataValue.GetValueOrDefault());
            int n = args.Raster.CellCount;
            // The band buffer is shared across iterations, so each band's resample reuses the
            // array from the one before it.
            float[] band = null;
            for (int i = 0; i < ProfileCount; i++)
            {
                Resample(args, i, ref band);
                // Assumes each resampled band holds at least n cells; row i begins at byte offset
                // i * n * 4.
                Buffer.BlockCopy(band, 0, outData, i * n * sizeof(float), n * sizeof(float));
            }
        }

        /// <summary>
        /// No range check here, so a bad index fails in the List indexer, not with a parameter
        /// name. Copies the band at native resolution into outData after sizing it to the band's
        /// length.
        /// </summary>
        public void GetProfile(int profileIndex, ref float[] outData)
        {
            var band = _data[profileIndex].Value;
            Utility.Buffers.EnsureArraySize(ref outData, band.Length);
            Buffer.BlockCopy(band, 0, outData, 0, band.Length * sizeof(float));
        }
    }

    internal partial class BandedRasterModifier<TIn, TOut> : IBandedRaster<TOut>
        where TIn : unmanaged where TOut : unmanaged
    {
        /// <summary>
        /// Wraps another banded raster and converts its values from TIn to TOut on every read,
        /// passing geometry and band count straight through.
        /// </summary>
        private readonly IBandedRaster<TIn> _input;
        private readonly Translator<TIn, TOut> _translator;

        public int ProfileCount => _input.ProfileCount;

        public Vectors.Extent ValidExtent => _input.ValidExtent;

        /// <summary>
        /// Translates the input's no-data marker with the same translator as the pixel data, so the
        /// marker stays recognisable after the cast.
        /// </summary>
        public TOut? NoDataValue
        {
            get
            {
                if (!_input.NoDataValue.HasValue)
                    return null;
                return _translator.Translate(_input.NoDataValue.Value);
            }
        }

        public RasterDefinition RasterDefinition => _input.RasterDefinition;

        public bool CanResampleInParallel => _input.CanResampleInParallel;

        /// <summary>
        /// Scratch buffer of input-typed values, one per thread, so parallel resampling calls don't
        /// overwrite each other's intermediate data.
        /// </summary>
        readonly System.Threading.ThreadLocal<TIn[]> _rasterBuffer = new System.Threading.ThreadLocal<TIn[]>(() => null);
        public BandedRasterModifier(IBandedRaster<TIn> input, Translator<TIn, TOut> translator)
        {
            _input = input;
            _translator = translator;
        }

        public void GetProfile(int profileIndex, ref TOut[] outData)
        {
            var tmpBuf = _rasterBuffer.Value;
            var localBuf = tmpBuf;
            _input.GetProfile(profileIndex, ref tmpBuf);
            _translator.Translate(tmpBuf, ref outData);
            // The input may have allocated or resized the buffer through the ref parameter;
            // keeping the new array lets the next call on this thread reuse it.
            if (tmpBuf != localBuf)
                _rasterBuffer.Value = tmpBuf;
        }

        public void Resample(ResampleArgs args, int profileIndex, ref TOut[] outData)
        {
            var tmpBuf = _rasterBuffer.Value;
            var localBuf = tmpBuf;
            _input.Resample(Clean(args), profileIndex, ref tmpBuf);
            _translator.Translate(tmpBuf, ref outData);
            if (tmpBuf != localBuf)
                _rasterBuffer.Value = tmpBuf;
        }

        /// <summary>
        /// Builds fresh args carrying only the raster, mode and cell-size ratio, with buffers set
        /// to start as no-data; any other settings on the caller's args are not passed to the
        /// input.
        /// </summary>
        private static ResampleArgs Clean(ResampleArgs args) => new ResampleArgs(args.Raster, args.Mode)
        {
            InitializeBufferToNoData = true,
            ResampleCellSizeRatio = args.ResampleCellSizeRatio
        };

        /// <summary>
        /// Allocates a fresh input-typed 2D buffer on every call, unlike the single-band path,
        /// which reuses the per-thread scratch.
        /// </summary>
        public void Resample(ResampleArgs args, ref TOut[,] outData)
        {
            TIn[,] tmp = null;
            _input.Resample(Clean(args), ref tmp);
            _translator.Translate(tmp, ref outData);
        }

        public TOut[,] SamplePoints(IList<Vectors.Point> points)
        {
            var vars = _input.SamplePoints(points);
            TOut[,] result = null;
            _translator.Translate(vars, ref result);
            return result;
        }

        public TOut[] SamplePoints(IList<Vectors.Point> points, int profileIndex)
        {
            var vars = _input.SamplePoints(points, profileIndex);
            TOut[] result = null;
            _translator.Translate(vars, ref result);
            return result;
        }
    }


    public static class IBandedRasterExtensions
    {
        /// <summary>
        /// Reads one value by resampling a one-cell raster definition built around the pixel and
        /// taking element 0.
        /// </summary>
        public static T GetPixel<T>(this IBandedRaster<T> pf, int profileIndex, int pixel) where T : struct
        {
            var args = new ResampleArgs(pf.RasterDefinition.GetCellRasterDefinition(pixel, 1));
            return pf.Resample(args, profileIndex)[0];
        }
        public static T GetPixel<T>(this IBandedRaster<T> pf, int profileIndex, Pixel pixel) where T : struct
        {
            var args = new ResampleArgs(pf.RasterDefinition.GetCellRasterDefinition(pixel, 1));
            return pf.Resample(args, profileIndex)[0];
        }

        /// <summary>
        /// Gets the profile in the default raster space.
        /// </summary>
        public static T[] GetProfile<T>(this IBandedRaster<T> pf, int profileIndex) where T : struct
        {
            T[] outdata = null;
            pf.GetProfile(profileIndex, ref outdata);
            return outdata;
        }

        /// <summary>
        /// Sums all bands in a <see cref="IBandedRaster{T}"/>, returning a <see cref="double"/>[].
        /// </summary>
        public static double[] PiecewiseSum(this IBandedRaster<float> pf)
        {
            // Accumulates in double, one slot per cell of the native raster, so summing many float
            // bands keeps more precision; cells that are -9999 in every band stay 0.
            var buf = new double[pf.RasterDefinition.CellCount];
            pf.ForEachBand(arr =>
            {
                for (int i = 0; i < arr.Length; i++)
                {
                    var pix = arr[i];
                    if (pix != -9999)
                        buf[i] += pix;
                }
            });
            return buf;
        }

        /// <summary>
        /// Invokes an action on each band of a <see cref="IBandedRaster{T}"/>, one band after another.
        /// </summary>
        public static void ForEachBand<T>(this IBandedRaster<T> ipf, Action<T[]> bandAction) where T : struct
        {
            // Resamples to the raster's own definition, so each band arrives at native resolution
            // in cell order.
            var args = new ResampleArgs(ipf.RasterDefinition);
            T[] buf = null;
            for (int i = 0; i < ipf.ProfileCount; i++)
            {
                // The same buffer may be handed back for every band, so an action that keeps the
                // array can see it overwritten by the next band.
                ipf.Resample(args, i, ref buf);
                bandAction.Invoke(buf);
            }
        }

        public static IBandedRaster<TOut> CastTo<TIn, TOut>(this IBandedRaster<TIn> src, Func<TIn, TOut> converter)
            where TIn : unmanaged where TOut : unmanaged
        {
            var trans = new Translator<TIn, TOut>(converter);
            return new BandedRasterModifier<TIn, TOut>(src, trans);
        }
        public static IBandedRaster<double> CastToD(this IBandedRaster<float> src)
        {
            // Widening copy from float to double; the translator gets indexable input and output
            // collections and writes element by element.
            var trans = new Translator<float, double>((TInArr, TOutArr) =>
            {
                for (int i = 0; i < TInArr.Count; i++)
                    TOutArr[i] = TInArr[i];
            });
            return new BandedRasterModifier<float, double>(src, trans);
        }
        public static IBandedRaster<float> CastToF(this IBandedRaster<double> src)
        {
            // Narrowing cast from double to float, which can round values or lose range.
            var trans = new Translator<double, float>((TInArr, TOutArr) =>
            {
                for (int i = 0; i < TInArr.Count; i++)
                    TOutArr[i] = (float)TInArr[i];
            });
            return new BandedRasterModifier<double, float>(src, trans);
        }
        public static IBandedRaster<TOut> WithTranslator<TIn, TOut>(this IBandedRaster<TIn> src, Translator<TIn, TOut> translator)
            where TIn : unmanaged where TOut : unmanaged
        {
            return new BandedRasterModifier<TIn, TOut>(src, translator);
        }

        /// <summary>
        /// Pairs each band with a timestep from the given list through a virtual wrapper; no bands
        /// are copied here.
        /// </summary>
        public static ITimeSeriesRaster<T> AsTimeSeriesRaster<T>(this IBandedRaster<T> resampler, IList<DateTime> timesteps) where T : struct
        {
            return new VirtualTimeSeriesRaster<T>(resampler, timesteps);
        }
    }
}
