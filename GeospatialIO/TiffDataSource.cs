using System;
using Geospatial.Rasters;
using Utility.Memory;
using System.Linq;

namespace Geospatial.IO
{
    /// <summary>
    /// A common abstract type for TIFF rooted data sources
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public abstract class TiffDataSource<T> : IPyramidTileProvider<T> where T : unmanaged
    {
        /// <summary>
        /// Get the Pyramid Level that is appropriate for the targetCellSize.
        /// </summary>
        /// <param name="targetCellSize"></param>
        /// <returns></returns>
        public ITileProvider<T> GetAppropriatePyramidLevel(double targetCellSize)
        {
            // Assumes levels are ordered from fine to coarse. Returns the coarsest level whose
            // cellsize does not exceed the target.
            for (int i = 0; i < PyramidLevel.Length; i++)
            {
                if (PyramidLevel[i].RasterDefinition.CellSize > targetCellSize)
                {
                    // If even level 0 is coarser than the target, level 0 is returned as the
                    // finest available.
                    if (i == 0)
                        return PyramidLevel[0];
                    return PyramidLevel[i - 1];
                }
            }

            // When every level is at or below the target, the last level is used. If there are no
            // levels, this returns null.
            return PyramidLevel.LastOrDefault();
        }

        /// <summary>
        /// Gets the underlying Pyramid Levels
        /// </summary>
        public abstract ITileProvider<T>[] PyramidLevel { get; protected set; }

        /// <summary>
        /// Get the underlying Cache Manager
        /// </summary>
        public abstract ICacheManager<Tuple<int, int>, T[]> CacheManager { get; }
    }
}
