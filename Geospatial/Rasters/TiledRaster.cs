using System;
using System.Collections.Generic;
using Geospatial.Vectors;
using Utility.Extensions;
using Geospatial.DataStructures;
using Utility;

namespace Geospatial.Rasters
{
    public class TiledRaster<T> : IRaster<T> where T : struct, IEquatable<T>
    {
        private readonly ITileProvider<T> _tileProvider;


        public Extent ValidExtent => _tileProvider.RasterDefinition.Extent;

        public T? NoDataValue => _tileProvider.NoDataValue;
        public RasterDefinition RasterDefinition => _tileProvider.RasterDefinition;




        public RasterDefinition TiledRasterDefinition => _tileProvider.TiledRasterDefinition;

        /// <summary>
        /// The world version of the cell sizing, this is "always" the finest possible cell
        /// resolution that could be represented in the world,
        /// but all of the tiles would be aggregated approximately by a factor.
        /// </summary>
        public RasterDefinition WorldRasterDefinition => _tileProvider.RasterDefinition;


        public ITileProvider<T> TileProvider => this._tileProvider;

        public TiledRaster(ITileProvider<T> tileProvider)
        {

            _tileProvider = tileProvider ?? throw new ArgumentNullException(nameof(tileProvider));
        }

        /// <summary>
        /// The tile covers one cell of the tile grid and is sampled at the world grid's cell size.
        /// </summary>
        public RasterDefinition GetTileRasterDefinition(Pixel tileIdx)
        {
            return new RasterDefinition(TiledRasterDefinition.CellExtent(tileIdx), WorldRasterDefinition.CellSize);
        }

        public void ReadTile(Pixel tileIdx, ref T[] data)
        {
            _tileProvider.ReadTile(tileIdx, ref data);
        }

        public void Resample(ResampleArgs args, ref T[] outData)
        {
            args.EnsureBuffer(ref outData, NoDataValue.GetValueOrDefault());
            var argsClone = args.Clone();
            //when reading multiple tiles, the first tile will set all its non data values, the ones it overlaps with the query,
            //if the initialize is true, all of these subsequent resamples will set no data against the empty dat, thus removing
            //everything that has been processed on the first tile
            argsClone.InitializeBufferToNoData = false;
            // Lambdas cannot capture a ref parameter, so this local holding the same array is used
            // instead.
            T[] od = outData;
            if (args.InterpolationModeRequiresNeighboringCells)
            {
                // Kernels that need neighboring cells read tiles in windows, so cells at tile
                // edges can see data across the boundary.
                TileOperations.ProcessWindowed(_tileProvider.TiledRasterDefinition, args.Raster.Extent, _tileProvider.RasterDefinition.CellSize, 999,
                    tIdx => new RasterData<T>(_tileProvider.GetTileRasterDefinition(tIdx), _tileProvider.ReadTile(tIdx)),
                    (tIdx, data) => RasterOperations.Resample(data, argsClone, ref od, NoDataValue.GetValueOrDefault()));
            }
            else // no-neighbors kernel approach...
            {

                // Each overlapping tile writes its part of the query into the shared buffer.
                TileOperations.ProcessTiles(_tileProvider, argsClone.Raster.Extent, true, (tIdx, rd, buf) => RasterOperations.Resample(rd, buf, argsClone, ref od, NoDataValue.GetValueOrDefault()),
                    ParallelizationIntent.Stalling);
            }
        }

        public T[] SamplePoints(IList<Point> points)
        {

            var outData = new T[points.Count];
            if (NoDataValue.HasValue)
                //default array is encoded as zero
                Utility.Buffers.ArraySetAll(outData, NoDataValue.Value);

            var ptExtent = Extent.Union(points);
            // Finds the tile-grid range covering every point, including tiles that are only partly
            // covered.
            var ptSubRange = this.TiledRasterDefinition.GetPixelRange(ptExtent, PixelRangeOptions.PartialPixelCovered);
            var sub = this.TiledRasterDefinition.GetSubRaster(ptSubRange);
            // When no tile overlaps, every point keeps the NoData or default value.
            if (sub == null)
                return outData;
            var indexer = new SpatialIndex<int>(sub);
            for (var i = 0; i < points.Count; i++)
            {
                indexer.AddInBounds(points[i], i);
            }

            // The tile buffer is reused across reads.
            var lastTile = null as T[];
            for (var r = ptSubRange.Top; r <= ptSubRange.Bottom; r++)
                for (var c = ptSubRange.Left; c <= ptSubRange.Right; c++)
                {
                    var absPixel = new Pixel(r, c);
                    // The index is built over the sub-grid, so the absolute tile index is moved
                    // into sub-grid coordinates.
                    var mappedPixel = this.TiledRasterDefinition.TransformIndexingToSubSpace(ptSubRange, absPixel);
                    var ptIndices = indexer.Bin(mappedPixel);
                    // Tiles that contain no points are never read.
                    if (!ptIndices.IsNullOrEmpty())
                    {
                        //load tile and all subsequent points inside of the extent...
                        ReadTile(absPixel, ref lastTile);
                        var tilePts = ptIndices.Select(i => points[i]).ToList();
                        var fromCurrentTile = RasterOperations.SamplePoints(
                            GetTileRasterDefinition(absPixel), lastTile, tilePts, NoDataValue);
                        for (var i = 0; i < ptIndices.Count; i++)
                        {
                            // Results come back in tilePts order and are written back to each
                            // point's original position.
                            outData[ptIndices[i]] = fromCurrentTile[i];
                        }
                    }
                }
            return outData;
        }

    }
}
