/*
 * Wraps a set of pyramid levels, each with its own cell size, as one raster. The constructor turns
 * every level into a rasterizer and takes the extent, definition and no-data value from the first
 * level. Resample picks one level by comparing cell sizes with the query and hands the whole
 * request to that level's rasterizer. A derived class can then act through AfterResample.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.Vectors;

namespace Geospatial.Rasters
{

    /// <summary>
    /// Groups a center tile with the eight tiles around it, four by edge and four by corner.
    /// </summary>
    public class TileWithNeighbors<T> where T : struct
    {
        public RasterData<T> Center { get; set; }
        public RasterData<T> Left { get; set; }
        public RasterData<T> Right { get; set; }
        public RasterData<T> Top { get; set; }
        public RasterData<T> Bottom { get; set; }

        public RasterData<T> UpperLeft { get; set; }
        public RasterData<T> UpperRight { get; set; }
        public RasterData<T> LowerLeft { get; set; }
        public RasterData<T> LowerRight { get; set; }
    }

    public class RasterPyramid<T> : IRasterPyramid<T> where T : struct, IEquatable<T>
    {
        readonly IPyramidTileProvider<T> _datasource;
        readonly List<IRaster<T>> _rasterizers;

        public RasterDefinition RasterDefinition { get; }
        public Extent ValidExtent => RasterDefinition.Extent;

        /// <summary>
        /// Settable after construction; Resample fills empty cells with it, or with default(T) when
        /// it is null.
        /// </summary>
        public T? NoDataValue { get; set; }

        public int PyramidCount => _datasource.PyramidLevel.Length;

        public IPyramidTileProvider<T> TileProvider => _datasource;

        public RasterPyramid(IPyramidTileProvider<T> source)
        {
            if (source == null)
                throw new ArgumentNullException(nameof(source));
            // At least one level is required, because First() and PyramidCount - 1 below would
            // fail on an empty list.
            if (source.PyramidLevel.Length == 0)
                throw new ArgumentException("source has no pyramid levels.");
            _datasource = source;
            // Keeps the same order as PyramidLevel, so an index from GetBestPyramidLevel selects
            // the matching rasterizer.
            _rasterizers = _datasource.PyramidLevel.Select(pl => pl.AsRasterizer()).ToList();

            var tp = _datasource.PyramidLevel.First();
            this.RasterDefinition = tp.RasterDefinition;
            NoDataValue = tp.NoDataValue;
        }


        protected virtual void AfterResample(RasterDefinition query)
        {

        }

        public void Resample(ResampleArgs args, ref T[] outData)
        {
            // The buffer is prepared here, before the chosen level writes into it.
            args.EnsureBuffer<T>(ref outData, NoDataValue.GetValueOrDefault());
            var idxBestCellSize = GetBestPyramidLevel(args.Raster.CellSize, args.ResampleCellSizeRatio);

            _rasterizers[idxBestCellSize].Resample(args, ref outData);
            // Runs after the chosen level has written its data and receives the query definition.
            this.AfterResample(args.Raster);
        }



        /// <summary>
        /// Returns the level just before the first one whose cell size reaches targetCellSize *
        /// heuristic. Example: levels 1, 2, 4, 8 with target 3 and ratio 1 give threshold 3, so
        /// level 2 (size 4) matches and level 1 (size 2) is returned. An exact match at 4 also
        /// returns size 2.
        /// </summary>
        /// <summary>
        /// The same choice over a list of tile-provider levels, finest first.
        /// </summary>
        internal static int GetBestPyramidLevel(IList<ITileProvider<T>> levels, double targetCellSize, double targetCellSizeHeuristic = 1)
        {
            for (int i = 0; i < levels.Count; i++)
            {
                if (levels[i].RasterDefinition.CellSize >= (targetCellSize * targetCellSizeHeuristic))
                    return i == 0 ? 0 : i - 1;
            }
            return levels.Count - 1;
        }

        /// <summary>
        /// Example: with levels of size 1, 2, 4 and 8 and a target of 10, no level reaches the
        /// threshold, so index 3 is returned.
        /// </summary>
        private int GetBestPyramidLevel(double targetCellSize, double targetCellSizeHeuristic = 1)
        {
            //from finest to coarsest
            for (int i = 0; i < PyramidCount; i++)
            {
                if (_datasource.PyramidLevel[i].RasterDefinition.CellSize >= (targetCellSize * targetCellSizeHeuristic))
                {
                    if (i == 0)
                        return 0;
                    else
                        return i - 1;
                }
            }
            //coarsest otherwise
            return PyramidCount - 1;
        }



        public T[] SamplePoints(IList<Point> points)
        {
            throw new NotSupportedException();
        }

        public IRaster<T> GetPyramidLevel(int pLevel)
        {
            return _rasterizers[pLevel];
        }
    }
}
