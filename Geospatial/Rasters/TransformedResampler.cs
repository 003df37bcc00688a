using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using Geospatial.Transformers;
using Geospatial.Vectors;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Describes a class to transform a resampler to another surface
    /// </summary>
    internal class TransformedResampler : IResample<float>, ISurface<float> {

        #region Fields

        /// <summary>
        /// The transformer
        /// </summary>
        protected readonly ISpatialTransformer _transformer;

        /// <summary>
        /// The inverted transformer
        /// </summary>
        protected readonly ISpatialTransformer _reversed;


        /// <summary>
        /// The resampler
        /// </summary>
        private readonly IResample<float> _resampler;

        #endregion //Fields

        #region Properties

        /// <summary>
        /// Gets the valid extent.
        /// </summary>
        /// <value>
        /// The valid extent.
        /// </value>
        public Extent ValidExtent => _resampler.ValidExtent.Transform(_transformer);

        /// <summary>
        /// Gets the no data value.
        /// </summary>
        /// <value>
        /// The no data value.
        /// </value>
        public float? NoDataValue => _resampler.NoDataValue;

        #endregion //Properties

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="TransformedResampler"/> class.
        /// </summary>
        /// <param name="resampler">The resampler.</param>
        /// <param name="transformer">The transformer.</param>
        public TransformedResampler(IResample<float> resampler, ISpatialTransformer transformer) {
            // No-data is passed through from this resampler unchanged; coverage is its extent
            // expressed in the transformed coordinate system.
            _resampler = resampler;
            _transformer = transformer;
            // The inverse is computed once here and reused for every Resample call, so requests
            // pay no per-call inversion cost.
            _reversed = transformer.GetInvertedTransformer();
        }

        #endregion //Constructor

        #region Methods

        /// <summary>
        /// Resamples data to a new grid.
        /// </summary>
        /// <param name="args">The arguments.</param>
        /// <param name="outData">The out data.</param>
        public void Resample(ResampleArgs args, ref float[] outData)
        {
            // The request is mapped back into the source coordinate system with the inverted
            // transformer, because the wrapped resampler only understands its own grid.
            var localResults = args.Transform(_reversed);
            // Left null so the wrapped resampler allocates the buffer sized to the transformed
            // grid, which can differ from the requested grid.
            float[] values = null;
            // Sampling happens entirely in the source system; the values line up with
            // localResults.Raster, not with args.Raster.
            _resampler.Resample(localResults, ref values);
            ////Warp to current locations
            RasterOperations.WarpData(localResults.Raster, values, args.Raster, ref outData, _reversed);
        }

        /// <summary>
        /// Point sampling is not supported by this resampler.
        /// </summary>
        /// <param name="points">The points.</param>
        /// <returns></returns>
        public float[] SamplePoints(IList<Point> points) => throw new NotSupportedException();

        #endregion //Methods
    }
}
