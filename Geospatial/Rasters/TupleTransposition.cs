using System.Runtime.CompilerServices;
using System.Collections.Generic;
using Utility;
using Utility.DataStructures;
using Geospatial.Rasters;
using Utility.Extensions;
using Utility.Remoting;
using Geospatial.Vectors;
using Geospatial.Transformers;

namespace Geospatial.Rasters
{
    /// <summary>
    /// FourSides counts the four edge neighbours; EightCorners also counts the diagonal ones.
    /// </summary>
    public enum RasterCellNeighborSet { FourSides, EightCorners }

    /// <summary>
    /// Represents a coordinate tuple on a two-dimensional discrete lattice, with a value associated with each lattice point
    /// </summary>
    public interface IRasterPyramid<T> : IRaster<T>, IResample<T>, ISurface<T>, IRasterDefinition where T : struct
    {
        /// <summary>
        /// Valid levels for GetPyramidLevel are 0 to PyramidCount minus 1.
        /// </summary>
        int PyramidCount { get; }
        IRaster<T> GetPyramidLevel(int lvl);
    }

    /// <summary>
    /// Interface that defines the public behavior for a raster resampler
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public interface IPrioritizedRasterCollection<T> : IResample<T>, ISurface<T> where T : struct
    {
        /// <summary>
        /// Members are listed in priority order, and the list is returned directly, so changes
        /// affect this collection.
        /// </summary>
        List<IRaster<T>> RasterCollection { get; }
    }
}
