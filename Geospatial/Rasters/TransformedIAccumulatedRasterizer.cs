using System;
using Geospatial.PairedData;
using Geospatial.Transformers;
using Geospatial.Vectors;
using Utility;
using Utility.Units;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Wraps an accumulated rasterizer that has its own absolute coordinate system (like a cartesian system or geographic), to apply to a
    /// reference grid (projection).
    /// </summary>
    class TransformedIAccumulatedRasterizer : TransformedIAccumulatedResampler, IAccumulatedRasterizer<float>
    {
        IAccumulatedRasterizer<float> _rasterizer;

        #region IRasterDefinition Implementation

        /// <summary>
        /// Always throws, because the wrapped source's definition is in its own coordinate system
        /// and does not describe the reference grid.
        /// </summary>
        public RasterDefinition RasterDefinition
        {
            get { throw new NotSupportedException(); }
        }
        #endregion
        #region Constructors

        /// <summary>
        /// The base class takes the transformer from the source system to the reference grid and
        /// inverts it.
        /// </summary>
        public TransformedIAccumulatedRasterizer(IAccumulatedRasterizer<float> rasterizer, ISpatialTransformer transformer)
            : base(rasterizer, transformer)
        {
            _rasterizer = rasterizer;
        }
        #endregion
    }
}
