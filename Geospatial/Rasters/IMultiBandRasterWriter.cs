using System;

namespace Geospatial.Rasters {
    public interface IMultiBandRasterWriter<T> : IBlockedRasterDefinition, ISurface<T> where T : unmanaged, IEquatable<T> {
        int ProfileCount { get; }
        /// <summary>
        /// When false, all WriteBlock calls must come from one thread.
        /// </summary>
        bool CanWriteTilesInParallel { get; }//we should be able to write to different tiles from different threads 
        /// <summary>
        /// The block index is an int here, while the readers use long.
        /// </summary>
        void WriteBlock(int profileIndex, int blockIndex, Memory<T> block);
        /// <summary>
        /// Commits written blocks; call it after the last WriteBlock.
        /// </summary>
        void Flush();
    }
}
