using System;

namespace Geospatial.Rasters {
    public interface IRasterWriter<T> : IRasterDefinition, ISurface<T> where T : unmanaged, IEquatable<T> {
        /// <summary>
        /// When false, all WriteBlock calls must come from one thread.
        /// </summary>
        bool CanWriteTilesInParallel { get; }//we should be able to write to different tiles from different threads 
        BlockSize BlockSize { get; }
        /// <summary>
        /// The block index is counted in BlockSize tiles.
        /// </summary>
        void WriteBlock(int blockIndex, Memory<T> block);
    }
}
