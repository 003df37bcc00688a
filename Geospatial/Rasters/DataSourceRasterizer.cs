using Geospatial.Vectors;
using System;
using System.Collections.Generic;
using Utility;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Creates a rasterizer wrapper around a IBandedRasterDataSource.
    /// Allows usage of any resample/inspection method.
    /// </summary>
    /// <typeparam name="T">Output data type for resampling</typeparam>
    internal class DataSourceRasterizer<T> : IBandedRaster<T> where T : struct, IEquatable<T>
    {
        private readonly IBandedRasterDataSource<T> _dataSource;

        public int                                  ProfileCount     => _dataSource.ProfileCount;
        public Extent                               ValidExtent      => _dataSource.RasterDefinition.Extent;
        public T?                                   NoDataValue      => _dataSource.NoDataValue;
        public RasterDefinition                     RasterDefinition => _dataSource.RasterDefinition;
        public bool                                 CanResampleInParallel => _dataSource.CanReadBlocksInParallel;

        /// <summary>
        /// Constructs a new DataSourceRasterizer
        /// </summary>
        /// <param name="dataSource">Data source to rasterize</param>
        public DataSourceRasterizer(IBandedRasterDataSource<T> dataSource)
        {
            _dataSource = dataSource;
        }
        
        /// <summary>
        /// Reads an entire profile from the datasource.
        /// This method may get called very infrequently depending on the Resampling method used.
        /// Use it only if necessary.
        /// </summary>
        /// <param name="profileIndex">Index of the profile to be read</param>
        /// <param name="outData">Output data array</param>
        public void GetProfile(int profileIndex, ref T[] outData)
        {
            _dataSource.ReadProfile(profileIndex, ref outData);
        }

        /// <summary>
        /// Resamples a the given profile of this raster
        /// </summary>
        /// <param name="args">Resampling arguments. These define where in the raster we need to sample from.</param>
        /// <param name="profileIndex">Profile index, ranging from 0 to the number of profiles (exclusvie).</param>
        /// <param name="outData">Output Data Buffer</param>
        public void Resample(ResampleArgs args, int profileIndex, ref T[] outData)
        {
            // A request that misses the source, either by extent or by pixel range, still gets a
            // buffer sized to the target cell count. It is filled with NoDataValue only when one
            // is defined; otherwise the earlier contents are left as they were.
            Extent outExtent = args.Raster.Extent;
            
            //If we're completely outside of the defined extent, exit early
            if(!outExtent.Overlaps(this.ValidExtent))
            {
                Utility.Buffers.EnsureArraySize(ref outData, args.Raster.CellCount);
                if (this.NoDataValue.HasValue)
                    Utility.Buffers.ArraySetAll(outData, this.NoDataValue.Value);
                return;
            }
            
            // PartialPixelCovered also takes in edge pixels that the output extent only partly
            // covers, so resampling near the border has source cells to draw on.
            PixelRange range = this.RasterDefinition.GetPixelRange(outExtent, PixelRangeOptions.PartialPixelCovered);

            //No overlap, skip doing any extra work
            if(range.IsNull())
            {
                Utility.Buffers.EnsureArraySize(ref outData, args.Raster.CellCount);
                
                if (this.NoDataValue.HasValue)
                    Utility.Buffers.ArraySetAll(outData, this.NoDataValue.Value);

                return;
            }
            
            // Only the covered range is read, and subRaster describes that smaller array so
            // Resample can map output cells into it instead of into the full raster.
            RasterDefinition subRaster = this.RasterDefinition.GetSubRaster(range);
            T[] hammer = _dataSource.ReadRange(profileIndex, range);

            // Without a NoDataValue, default(T) stands in as the fill for output cells that get no
            // source data.
            RasterOperations.Resample(subRaster, hammer, args, ref outData, this.NoDataValue ?? default(T));
        }

        /// <summary>
        /// Batch point sample implementation
        /// </summary>
        /// <param name="points">Pooints to sample</param>
        /// <returns>Sampled data</returns>
        public T[,] SamplePoints(IList<Point> points)
        {
            T[,] data = new T[this.ProfileCount, points.Count];
            
            // A source with a vertical chunk size stores all profiles of a cell range together, so
            // it is cheaper to read each vertical block once than to read one block per profile.
            if(_dataSource.VerticallyChunkedBlockSize.IsNull())
            {
                SamplePointsByProfile(points, data);
            }
            else
            {
                SamplePointsByVerticalBlock(points, data);
            }

            return data;
        }
        private void SamplePointsByProfile(IList<Point> points, T[,] outData)
        {
            T noData = this.NoDataValue ?? default(T);

            //Buckets points based off block mapping
            Dictionary<int, List<int>> blockBuckets = _dataSource.GetBlockPointMap(points); //Buckets paramater by block id
            // The same buffer is reused for every ReadBlock, which resizes it on the first call.
            T[] blockData = null; //This gets resized in the first call to ReadBlock. Just declared here to save on iterations

            //Iterate the different profiles
            for (int profile = 0; profile < this.ProfileCount; profile++)
            {
                foreach(KeyValuePair<int, List<int>> kvp in blockBuckets)
                {
                    int blockId = kvp.Key;
                    List<int> pointIndexes = kvp.Value;

                    //No data handling
                    if (blockId == -1)
                    {
                        foreach (int pointIndex in pointIndexes)
                        {
                            outData[profile, pointIndex] = noData;
                        }

                        continue;
                    }

                    //Read the block, get the raster locally - don't rely on the one we're rastering from.
                    _dataSource.ReadBlock(profile, blockId, ref blockData);
                    // The block's own definition turns a world point into an index into blockData,
                    // which holds only that block's cells.
                    RasterDefinition blockRaster = this.RasterDefinition.GetBlockRaster(_dataSource.BlockSize, blockId);

                    //Map the point to our local block
                    foreach (int pointIndex in pointIndexes)
                    {
                        int localCellIndex = blockRaster.CellIndexBounded(points[pointIndex]);

                        // GetBlockPointMap placed the point in this block, so a bounded lookup
                        // that misses means the point-to-block mapping and the block geometry
                        // disagree.
                        if (localCellIndex == -1) //Shouldn't be possible
                            throw new Exception("Point/Block raster error.");

                        outData[profile, pointIndex] = blockData[localCellIndex];
                    }
                }


            }
        }
        private void SamplePointsByVerticalBlock(IList<Point> points, T[,] outData)
        {
            int blockSize = _dataSource.VerticallyChunkedBlockSize.Width;
            Dictionary<int, List<int>> vertBlocks = new Dictionary<int, List<int>>();
            RasterDefinition def = this.RasterDefinition;

            for(int point = 0; point < points.Count; point++)
            {
                Point p = points[point];
                int cellIndex = def.CellIndexBounded(p);
                if (cellIndex == -1)
                {
                    for (int profile = 0; profile < this.ProfileCount; profile++)
                        outData[profile, point] = this.NoDataValue ?? default(T);
                    continue;
                }
                // Vertical blocks cover blockSize consecutive cells in flat cell-index order; with
                // blockSize 100, cell 250 falls in block 2 at offset 50.
                int block = cellIndex / blockSize;

                if (!vertBlocks.TryGetValue(block, out List<int> hammer))
                {
                    hammer = new List<int>();
                    hammer.Add(point);
                    vertBlocks[block] = hammer;
                }
                else
                    hammer.Add(point);
            }

            T[] vertBlock = null;
            foreach (KeyValuePair<int,List<int>> kvp in vertBlocks)
            {
                int blockIndex = kvp.Key;
                _dataSource.ReadVerticalBlock(blockIndex, ref vertBlock);

                foreach (int point in kvp.Value)
                {
                    Point p = points[point];
                    int offsetCell = def.CellIndex(p) - blockIndex * blockSize;
                    

                    for(int profile = 0; profile < this.ProfileCount; profile ++)
                    {
                        // Inside a vertical block the data is profile-major: profile p of a cell
                        // sits at p * blockSize + offset. With blockSize 100, profile 3 at offset
                        // 50 is element 350.
                        outData[profile, point] = vertBlock[profile* blockSize + offsetCell];
                    }
                }
            }
        }

        /// <summary>
        /// Sample a number of points across a single profile
        /// </summary>
        public T[] SamplePoints(IList<Point> points, int profileIndex)
        {
            T[] data = new T[points.Count];
            T noData = this.NoDataValue ?? default(T);
            
            //Buckets points based off block mapping
            Dictionary<int, List<int>> blockBuckets = _dataSource.GetBlockPointMap(points); //Buckets paramater by block id
            T[] blockData = null; //This gets resized in the first call to ReadBlock. Just declared here to save on iterations

            //Iterate the blocks
            foreach (KeyValuePair<int, List<int>> kvp in blockBuckets)
            {
                int blockId = kvp.Key;
                List<int> pointIndexes = kvp.Value;

                //No data handling
                if (blockId == -1)
                {
                    foreach (int pointIndex in pointIndexes)
                    {
                        data[pointIndex] = noData;
                    }

                    continue;
                }

                //Read the block, get the raster locally - don't rely on the one we're rastering from.
                _dataSource.ReadBlock(profileIndex, blockId, ref blockData);
                RasterDefinition blockRaster = this.RasterDefinition.GetBlockRaster(_dataSource.BlockSize, blockId);

                //Map the point to our local block
                foreach (int pointIndex in pointIndexes)
                {
                    int localCellIndex = blockRaster.CellIndexBounded(points[pointIndex]);

                    if (localCellIndex == -1) //Shouldn't be possible
                        throw new Exception("Point/Block raster error.");

                    data[pointIndex] = blockData[localCellIndex];
                }
            }
            return data;
        }

        public void Resample(ResampleArgs args, ref T[,] outData)
        {
            // Only per-profile resampling is offered; callers have to loop over the profile
            // indexes.
            throw new NotSupportedException("Resampling all profiles at once is not supported.");
        }
    }
}
