using Geospatial.Transformers;
using Geospatial.Vectors;
using System;

namespace Geospatial.Rasters
{
    /// <summary>Algorithm arguments for resampling.</summary>
    public class ResampleArgs
    {
        /// <summary>Raster regisration of queried data.</summary>
        public RasterDefinition Raster { get; set; }

        /// <summary>Algorithm interpolation mode.</summary>
        public InterpolationMode Mode { get; set; }

        /// <summary>If exists (and <see cref="Mode"/> = InterpolationMode.Nearest), this can be used to shrink or grow
        /// the size of a cell.</summary>
        public float ResampleCellSizeRatio { get; set; } = 1.0f;

        /// <summary>
        /// Any mode not listed here, such as Nearest, returns false.
        /// </summary>
        public bool InterpolationModeRequiresNeighboringCells =>
            Mode == InterpolationMode.AreaAveraged ||
            Mode == InterpolationMode.Hybrid ||
            Mode == InterpolationMode.Linear ||
            Mode == InterpolationMode.Smooth;

        /// <summary>
        /// When false, EnsureBuffer only sizes the buffer, so a reused array keeps its old contents
        /// in cells the resampler does not write.
        /// </summary>
        public bool InitializeBufferToNoData { get; set; } = true;

        /// <summary>
        /// Progress and cancellation for the request; by default a reporter nobody listens to.
        /// </summary>
        public Utility.Progress.ProgressReporter Reporter { get; set; } = Utility.Progress.ProgressReporter.None();

        public ResampleArgs(RasterDefinition queryRaster)
        {
            Raster = queryRaster;
        }

        public ResampleArgs(RasterDefinition queryRaster, InterpolationMode mode)
        {
            Raster = queryRaster;
            Mode = mode;
        }

        /// <summary>
        /// Mode, cell-size ratio and buffer initialisation taken from a SamplingParams.
        /// </summary>
        public ResampleArgs(RasterDefinition queryRaster, SamplingParams sampling)
        {
            Raster = queryRaster;
            Mode = sampling.Mode;
            InitializeBufferToNoData = sampling.InitializeBufferToNoData;
            if (!sampling.IsNull())
                ResampleCellSizeRatio = sampling.ResampleCellSizeRatio;
        }

        /// <summary>
        /// The buffer is sized to Raster.CellCount.
        /// </summary>
        /// <summary>
        /// The same for a caller-sized buffer: with InitializeBufferToNoData and a no-data value,
        /// every cell is set to it; otherwise the buffer is left as it is.
        /// </summary>
        public void EnsureBuffer<T>(Memory<T> outData, T? noData) where T : struct
        {
            if (InitializeBufferToNoData && noData.HasValue)
                outData.Span.Fill(noData.Value);
        }

        public void EnsureBuffer<T>(ref T[] outData, T noData) where T : struct
        {
            if (InitializeBufferToNoData)
            {
                Utility.Buffers.ArraySetAllVB(ref outData, noData, Raster.CellCount);
            }
            else
            {
                Utility.Buffers.EnsureArraySize(ref outData, Raster.CellCount);
            }
        }

        /// <summary>
        /// The first dimension is the profile and the second is the cell index in Raster.
        /// </summary>
        public void EnsureTimeSeriesBuffer<T>(ref T[,] outData, int profileCount, T noData) where T: struct
        {
            Utility.Buffers.EnsureArraySize(ref outData, profileCount, Raster.CellCount);

            if (InitializeBufferToNoData)
                Utility.Buffers.ArraySetAll(outData, noData);
        }

        /// <summary>A clone that leaves the caller's buffer as it is instead of filling it with no data.</summary>
        public ResampleArgs CloneWithoutBufferClear()
        {
            var dup = Clone();
            dup.InitializeBufferToNoData = false;
            return dup;
        }

        public ResampleArgs Clone()
        {
            // Copies every settable property. A new property must be added here, or Transform and
            // TryTransform will drop it.
            return new ResampleArgs(Raster, Mode)
            {
                InitializeBufferToNoData = InitializeBufferToNoData,
                ResampleCellSizeRatio = ResampleCellSizeRatio,
                Reporter = Reporter
            };
        }

        public ResampleArgs Transform(ISpatialTransformer transformer)
        {
            ResampleArgs dup = this.Clone();
            dup.Raster = dup.Raster.Transform(transformer);
            return dup;
        }

        public bool TryTransform(ISpatialTransformer transformer, out ResampleArgs warpedArgs)
        {
            // warpedArgs is always assigned. On failure it is a copy whose Raster is
            // untransformed.
            warpedArgs = this.Clone();

            if(Raster.TryTransform(transformer, out var xRaster))
            {
                warpedArgs.Raster = xRaster;
                return true;
            }

            return false;
        }
    }
}
