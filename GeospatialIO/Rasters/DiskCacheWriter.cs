using System;
using System.Collections.Concurrent;
using System.IO;
using System.Runtime.InteropServices;
using Geospatial.Rasters;
using Geospatial.Vectors;
using Utility.Files;
using Utility.Memory;

namespace Geospatial.IO.Rasters;

/// <summary>
/// Caches raster tiles to a temporary disk file while generation is in progress.
/// Once all tiles are written the data can be materialized into another <see cref="IRasterProvider{T}"/>
/// or the <see cref="IRasterWriter{T}"/> APIs can be used to burn the cache onto another disk raster.
/// </summary>
/// <typeparam name="T">The unmanaged value type being cached.</typeparam>
public class DiskCacheWriter<T> : ITileReaderWriter<T>
    where T : unmanaged, IEquatable<T>
{
    public const int DefaultTileSize = 256;
    private bool disposedValue;
    private readonly string _tempFile;
    private readonly Pool<Stream> _fsPool;
    private readonly ConcurrentBag<Stream> _streams = new ConcurrentBag<Stream>();

    public BlockSize BlockSize { get; }
    public int TileSize => DefaultTileSize;
    public RasterDefinition TiledRasterDefinition { get; }
    public RasterDefinition RasterDefinition { get; }

    public bool CanWriteTilesInParallel { get; }

    public Extent ValidExtent => RasterDefinition.Extent;

    public T? NoDataValue { get; }

    public int TileCount { get; }

    public int BytesPerTile { get; }

    public long TotalBytes => (long)BytesPerTile * TileCount;

    public bool ReadBlock(long blockIndex, Memory<T> block)
    {
        // Each call takes its own pooled stream, so setting Position and then reading or writing
        // is not interleaved with other callers on one stream.
        using (var handle = _fsPool.Acquire())
        {
            var fs = handle.Data;
            // blockIndex is already long, so the offset is computed in 64 bits.
            fs.Position = blockIndex * BytesPerTile;
            var span = MemoryMarshal.AsBytes(block.Span);
            int read = fs.Read(span);
            // A short read returns false. This happens when the tile lies past the end of the
            // file, for example when it was never written.
            return read == span.Length;
        }
    }

    public void WriteBlock(int blockIndex, Memory<T> block)
    {
        using (var handle = _fsPool.Acquire())
        {
            var fs = handle.Data;
            // The cast to long comes before the multiply so large indices don't overflow int. For
            // example, tile 8192 × 262144 bytes is past int.MaxValue.
            fs.Position = (long)blockIndex * BytesPerTile;
            fs.Write(MemoryMarshal.AsBytes(block.Span));
        }
    }

    public RasterDefinition GetBlockRaster(int blockIndex) => RasterDefinition.GetBlockRaster(BlockSize, blockIndex);

    /// <summary>
    /// Initializes a cache for the supplied target raster definition.
    /// </summary>
    /// <param name="targetRasterDefinition">The destination raster definition this cache seeks to fill.</param>
    /// <param name="noDataValue">The value used for unfilled regions.</param>
    /// <param name="tempFilePath">Optional override for where the cache file is stored.</param>
    public DiskCacheWriter(RasterDefinition targetRasterDefinition, T? noDataValue, string? tempFilePath = null)
    {
        RasterDefinition = targetRasterDefinition;
        NoDataValue = noDataValue;
        _tempFile = tempFilePath ?? Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

        // Mirror the IRasterPartitioner logic for tile sizing/counts.
        BlockSize = new BlockSize(DefaultTileSize, DefaultTileSize);
        var firstBlockRaster = GetBlockRaster(0);
        // Every tile gets the same byte stride, sized from block 0, so edge tiles use a full slot
        // in the file. For example, 256 × 256 cells of a 4-byte T gives 262144 bytes per tile.
        BytesPerTile = firstBlockRaster.CellCount * Marshal.SizeOf<T>();
        targetRasterDefinition.GetBlockDimensions(BlockSize, out var tilesWide, out var tilesHigh);

        TileCount = tilesWide * tilesHigh;

        // Create a tiled raster definition sized to the block grid (edge blocks are padded).
        var tiledHeight = tilesHigh * BlockSize.Height;
        // Widths round up to whole tiles. For example, 1000 columns gives 4 tiles and 1024
        // columns.
        var tiledWidth = tilesWide * BlockSize.Width;
        TiledRasterDefinition = new RasterDefinition(
            targetRasterDefinition.Extent.UpperLeft,
            targetRasterDefinition.CellSize,
            tiledHeight,
            tiledWidth);
        // Every pooled stream opens the same file with FileShare.ReadWrite, so several handles can
        // be open at once, each with its own position.
        _fsPool = new Pool<Stream>(() =>
        {
            Stream fs = new FileStream(_tempFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite);
            _streams.Add(fs);
            return fs;
        });

    }

    protected virtual void Dispose(bool disposing)
    {
        // This also runs from the finalizer, so the temporary file is removed even without an
        // explicit Dispose.
        if (!disposedValue)
        {
            if (disposing)
            {
                foreach (var stream in _streams)
                {
                    stream.Dispose();
                }
            }
            // Remove the cache file.
            FileHelpers.TryDelete(_tempFile, 1000);
            disposedValue = true;
        }
    }

    ~DiskCacheWriter()
    {
        // Do not change this code. Put cleanup code in Dispose(bool disposing) above.
        Dispose(disposing: false);
    }

    public void Dispose()
    {
        // Do not change this code. Put cleanup code in Dispose(bool disposing) above.
        Dispose(disposing: true);
        GC.SuppressFinalize(this);
    }
}
