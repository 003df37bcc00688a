using System;
using System.Runtime.InteropServices;
using Geospatial.Vectors;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Raw access and point sampling of the in-memory bands.
    /// </summary>
    public partial class MemoryBandedRaster<T>
    {
        /// <summary>
        /// The band as an array: the band's own array when it wraps a whole one, else a copy.
        /// </summary>
        private T[] BandArray(int bandIndex)
        {
            var band = _bands[bandIndex];
            if (MemoryMarshal.TryGetArray<T>(band, out var seg) && seg.Offset == 0 && seg.Count == seg.Array!.Length)
                return seg.Array;
            return band.ToArray();
        }

        /// <summary>
        /// Copies the cells of the range, row-major, into result (range.RowCount * range.ColCount cells).
        /// </summary>
        public void GetRange(PixelRange range, int bandIndex, Memory<T> result)
        {
            var src = _bands[bandIndex].Span;
            var dst = result.Span;
            int cols = RasterDefinition.Cols;
            int width = range.ColCount;
            int o = 0;
            for (int r = range.MinRow; r <= range.MaxRow; r++)
            {
                src.Slice(r * cols + range.MinCol, width).CopyTo(dst.Slice(o, width));
                o += width;
            }
        }

        public void SamplePoints(Memory<Point> points, int bandIndex, Memory<T> outData)
        {
            var vals = RasterOperations.SamplePoints(RasterDefinition, BandArray(bandIndex), points.ToArray(), NoDataValue);
            vals.AsMemory(0, Math.Min(vals.Length, outData.Length)).CopyTo(outData);
        }

        public void SamplePoints(Memory<Point> points, int startBandIndex, int bandCount, Memory<T>[] outData)
            => this.SamplePoints_NaiiveLoop(points, startBandIndex, bandCount, outData);
    }
}
