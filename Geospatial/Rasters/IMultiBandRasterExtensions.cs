/*
 * Extension helpers for reading multi-band rasters: whole bands as arrays, single pixels, a
 * per-cell sum across bands and a callback over each band. Further helpers wrap a raster so its
 * values are converted or it is seen as a time series. Reads go through GetRange over a pixel
 * range, while ForEachBand drives Resample on the raster's own grid with one pooled buffer.
 */
using Geospatial.Transformers;
using Utility.Memory;

namespace Geospatial.Rasters
{

    public static class IMultiBandRasterExtensions
    {

        public static void GetBand<T>(this IMultiBandRaster<T> raster, int bandIndex, out T[] outData)
            where T : unmanaged, IEquatable<T>
        {
            var def = raster.RasterDefinition;
            outData = new T[def.CellCount];
            raster.GetRange(def.FullRange(), bandIndex, outData);
        }

        public static T[] GetBand<T>(this IMultiBandRaster<T> raster, int bandIndex)
            where T : unmanaged, IEquatable<T>
        {
            var def = raster.RasterDefinition;
            T[] data = new T[def.CellCount];
            raster.GetRange(def.FullRange(), bandIndex, data);
            return data;
        }

        /// <summary>
        /// The full range is written into the caller's buffer, so it needs room for every cell.
        /// </summary>
        public static void GetBand<T>(this IMultiBandRaster<T> raster, int bandIndex, Memory<T> outData)
            where T : unmanaged, IEquatable<T>
        {
            raster.GetRange(raster.RasterDefinition.FullRange(), bandIndex, outData);
        }

        public static T GetPixel<T>(this IMultiBandRaster<T> pf, int bandIndex, int pixel)
            where T : unmanaged, IEquatable<T>
        {
            // The flat index is first turned into a 2D pixel. That pixel is then read as a range
            // starting and ending on it, which yields one value.
            Pixel px = pf.RasterDefinition.CellIndex2D(pixel);
            return pf.GetPixel(bandIndex, px);
        }
        public static T GetPixel<T>(this IMultiBandRaster<T> pf, int bandIndex, Pixel pixel)
            where T : unmanaged, IEquatable<T>
        {
            var pr = new PixelRange(pixel, pixel);
            T[] value = new T[1];
            pf.GetRange(pr, bandIndex, value);
            return value[0];
        }

        /// <summary>
        /// Cells holding exactly -9999 are skipped, so a cell that is -9999 in every band stays 0.
        /// For band values 1.5, -9999 and 2, a cell sums to 3.5. Totals are kept in double to limit
        /// rounding across many bands.
        /// </summary>
        public static double[] PiecewiseSum(this IMultiBandRaster<float> pf)
        {
            double[] buf = new double[pf.RasterDefinition.CellCount];
            pf.ForEachBand((mem) =>
            {
                Span<float> data = mem.Span;
                for(int i = 0; i < data.Length; i++)
                {
                    float f = data[i];
                    if (f != -9999)
                        buf[i] += f;
                }
            });
            return buf;
        }

        public static void ForEachBand<T>(this IMultiBandRaster<T> ipf, Action<Memory<T>> bandAction)
            where T : unmanaged, IEquatable<T>
        {
            ResampleArgs args = new ResampleArgs(ipf.RasterDefinition);
            int len = ipf.RasterDefinition.CellCount;
            // One pooled buffer is reused for every band, so the callback must copy anything it
            // wants to keep. The next band overwrites the buffer, and it returns to the pool when
            // the loop ends.
            using var mem = SharedMemoryPool<T>.Rent(len);
            Memory<T> fullMem = mem.Memory.Slice(0, len);

            for (int i = 0; i < ipf.ProfileCount; i++)
            {
                ipf.Resample(args, i, fullMem, null);
                bandAction(fullMem);
            }
        }

        public static IMultiBandRaster<TOut> WithTranslator<TIn, TOut>(this IMultiBandRaster<TIn> src, ConverterDelegates.ConvertTo<TIn, TOut> translator)
            where TIn : unmanaged, IEquatable<TIn>
            where TOut : unmanaged, IEquatable<TOut>
        {
            return new MultiBandRasterModifier<TIn, TOut>(src, translator);
        }

        public static ITimeSeriesRaster<T> AsTimeSeriesRaster<T>(this IMultiBandRaster<T> resampler, IList<DateTime> timesteps)
            where T : unmanaged, IEquatable<T>
        {
            return new VirtualTimeSeriesRaster<T>(resampler.ToBandedRasterView(), timesteps);
        }
    }
}
