using Geospatial.Rasters;
using Geospatial.Vectors;
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.Rendering.Layers;
using Utility.Memory;

namespace Geospatial.Rendering
{
    /// <summary>
    /// Represents a plotting requst for a given map region.  Based on the LayeredBitmapControl.
    /// </summary>
    public class PlotRequest
    {
        /// <summary>
        /// The grid for this request. The colour buffer and both scratch pools are sized to its
        /// CellCount.
        /// </summary>
        public readonly RasterDefinition RasterQuery;

        /// <summary>
        /// A buffer of integers corresponding to the <see cref="RasterQuery"/>.
        /// </summary>
        private int[] ColorBufferARGB { get; }

        public readonly BufferPool<int> IntegerScratchSpace;

        public readonly BufferPool<float> DataScratchSpace;

        public string DebugLabel;

        /// <summary>
        /// Provides the number of times this has been splatted upon.
        /// </summary>
        public int SplatCount { get; private set; }

        /// <summary>
        /// Create a new request for the given region and provide no buffer.
        /// </summary>
        /// <param name="query"></param>
        public PlotRequest(RasterDefinition query) : this(query, new int[query.CellCount])
        {
        }

        /// <summary>
        /// Keyed by layer reference, so a layer that sets its data again replaces its earlier
        /// entry.
        /// </summary>
        public Dictionary<IRenderLayer, float[]> RasterData = new Dictionary<IRenderLayer, float[]>();

        /// <summary>
        /// Create a new request for the given region and buffer.
        /// </summary>
        /// <param name="query">Region.</param>
        /// <param name="buffer">Color buffer (ARGB).</param>
        public PlotRequest(RasterDefinition query, int[] buffer)
        {
            // A null for either argument throws one ArgumentNullException that names both.
            if (query == null || buffer == null)
                throw new ArgumentNullException($"{nameof(query)}|{nameof(buffer)}");
            // The buffer must match the grid cell for cell, so each entry is one cell of the
            // query.
            if (query.CellCount != buffer.Length)
                throw new ArgumentException("Raster query does not match the input buffer length.");

            RasterQuery = query;
            // Held by reference, so splats land in the caller's array without a copy.
            ColorBufferARGB = buffer;
            IntegerScratchSpace = BufferPool<int>.GetBufferPool(query.CellCount, 0); // must be manually allocated due to its potential use in derived classes
            // The float pool is requested with -9999, the value the fills pass as no-data when
            // estimating ramps.
            DataScratchSpace = BufferPool<float>.GetBufferPool(query.CellCount, -9999f);
        }
        
        /// <summary>
        /// Splat additively.
        /// </summary>
        /// <param name="bufARGB">New buffer to splat.</param>
        public void Splat(int[] bufARGB)
        {
            ImageOperations.MergeColorBuffers(bufARGB, ColorBufferARGB);
            // Counts calls, whatever the splatted buffer contains.
            SplatCount++;
        }

        /// <summary>
        /// Splat additively.
        /// </summary>
        /// <param name="bufRGB">New buffer to splat.</param>
        public void Splat(byte[,] bufRGB)
        {
            ImageOperations.MergeColorBuffers(bufRGB, ColorBufferARGB);
            SplatCount++;
        }

        /// <summary>
        /// Optional
        /// Allow a RenderLayer to store a reference to the data we used in its plotting request
        /// So it can be displayed somewhere on the front-end
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="data"></param>
        public void SetRasterData(IRenderLayer sender, float[] data)
        {
            // Stores a copy, so later writes by the layer to its own array do not change what is
            // shown. Null data throws here.
            RasterData[sender] = data.ToArray();
        }
    }
}
