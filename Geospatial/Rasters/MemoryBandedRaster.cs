/*
 * Serves bands held as in-memory buffers as a multi-band raster, resampling a chosen band into a
 * caller's buffer.
 */
using System;
using System.Collections.Generic;
using Geospatial.Vectors;

namespace Geospatial.Rasters
{
    public partial class MemoryBandedRaster<T> : IMultiBandRaster<T>
    where T : unmanaged, IEquatable<T>
    {

        private readonly IList<Memory<T>> _bands;

        public int ProfileCount => _bands.Count;

        public Extent ValidExtent => RasterDefinition.Extent;

        public T? NoDataValue { get; set; }

        public RasterDefinition RasterDefinition { get; }

        public MemoryBandedRaster(RasterDefinition rdef, IList<Memory<T>> bands)
        {
            RasterDefinition = rdef;
            _bands = bands;
        }

        /// <summary>
        /// RasterOperations.Resample fills the result array through the ref argument. Only as many
        /// values as both arrays hold are copied, so a shorter outData gets a truncated result and
        /// a longer one keeps its trailing contents. A null NoDataValue is passed as default(T).
        /// </summary>
        public void Resample(ResampleArgs args, int bandIndex, Memory<T> outData, ResampleCache? cache = null)
        {
            T[] result = null;
            RasterOperations.Resample(RasterDefinition, BandArray(bandIndex), args, ref result, NoDataValue ?? default);
            result.AsMemory(0, Math.Min(result.Length, outData.Length)).CopyTo(outData);
        }

        public void Resample(ResampleArgs args, int startBandIndex, int bandCount, Memory<T>[] outData)
            => this.Resample_NaiiveLoop(args, startBandIndex, bandCount, outData);
    }
}
