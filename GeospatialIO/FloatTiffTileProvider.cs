using TiffBinaryReader;
using Utility;
using Utility.Memory;

namespace Geospatial.IO
{
    /// <summary>
    /// A float tile provider for Tiffs in a pyramid with an internal cache.
    /// </summary>
    internal sealed class FloatTiffTileProvider : TiffTileProvider<float>
    {
        /// <summary>
        /// The file stays open for the provider's lifetime, because tiles are read on demand.
        /// </summary>
        private readonly TiffFile _reader;//<-- This is an instance of a reader that will maintain access to the underlying stream to pull out tiles.

        public FloatTiffTileProvider(TiffDirectory td, TiffFile reader, ICacheManager<int, float[]> tileCache)
            : base(td, tileCache)
        {
            _reader = reader;

            // NoData text that does not parse as a float, or is empty, means no nodata value.
            if (float.TryParse(td.Metadata.NoData, out float fltVal))
            {
                NoDataValue = fltVal;
                return;
            }
            NoDataValue = null;
        }

        /// <summary>
        /// This returns true, marking tile reads as safe to run in parallel on the shared reader.
        /// </summary>
        public override bool CanReadTilesInParallel => true;

        protected override void ReadTileInternal(int pyramidLevel, int tileIdx, ref float[] data)
        {
            // Reads from the pyramid level passed in, not from the directory given at
            // construction.
            _reader.Directories[pyramidLevel].GetTile(tileIdx, ref data);
        }
    }
}
