using System;
using System.Linq;

using Geospatial.Vectors;

namespace Geospatial.Rasters
{
    /// <summary>
    /// The input sources are registered on one tiled grid, that of the first source. A tile is
    /// read from each source in list order; a later source fills only the cells that are still
    /// no-data, so earlier sources win where they hold data.
    /// </summary>
    internal partial class RegisteredTileProvider<T>
    {
        private ITileProvider<T> First => InputSources[0];

        public int TileSize => First.TileSize;
        public RasterDefinition TiledRasterDefinition => First.TiledRasterDefinition;
        public RasterDefinition RasterDefinition => First.RasterDefinition;
        public Extent ValidExtent => Extent.Union(InputSources.Select(s => s.ValidExtent));
        public T? NoDataValue => First.NoDataValue;

        public bool ReadBlock(long blockIndex, Memory<T> block)
        {
            First.ReadBlock(blockIndex, block);
            if (NoDataValue is not T noData) return true;
            var span = block.Span;
            var buffer = new T[block.Length];
            for (int s = 1; s < InputSources.Count; s++)
            {
                if (!span.Contains(noData)) break;
                InputSources[s].ReadBlock(blockIndex, buffer);
                T? srcNoData = InputSources[s].NoDataValue;
                for (int i = 0; i < span.Length; i++)
                    if (span[i].Equals(noData) && !(srcNoData is T sn && buffer[i].Equals(sn)))
                        span[i] = buffer[i];
            }
            return true;
        }
    }
}
