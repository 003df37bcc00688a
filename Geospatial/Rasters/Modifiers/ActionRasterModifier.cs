/*
 * Wraps a float raster so that resampled values come back passed through a caller-supplied
 * function, while the raster definition, valid extent and nodata value are read straight from the
 * source. Resample lets the source fill the buffer first, then transforms it in place, leaving
 * cells that equal the source's nodata value untouched. A second wrapper in the file reports the
 * source's valid extent narrowed by a clip extent.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Geospatial.Vectors;

namespace Geospatial.Rasters.Modifiers
{
    /// <summary>
    /// Takes a raster, and modifies it using an arbitrary function.
    /// </summary>
    public class ActionRasterModifier : IRaster<float>
    {
        private IRaster<float> _sourceRaster;

        private Func<float, float> _modificationFunc;
        public RasterDefinition RasterDefinition => _sourceRaster.RasterDefinition;

        public Extent ValidExtent => _sourceRaster.ValidExtent;

        public float? NoDataValue => _sourceRaster.NoDataValue;

        /// <summary>
        /// This has no setter and no other assignment, so it is always UseParallel and the
        /// threshold below stays at 4,000.
        /// </summary>
        public Utility.ParallelizationIntent ParallelIntent { get; } = Utility.ParallelizationIntent.UseParallel;

        public ActionRasterModifier(IRaster<float> src, Func<float, float> modifier)
        {
            _sourceRaster = src;
            _modificationFunc = modifier;
        }

        public void Resample(ResampleArgs args, ref float[] outData)
        {


            if(args.InitializeBufferToNoData == false)
            {
                throw new NotImplementedException("See the commented function below");
            }
            // The source must fill the buffer before the transform runs, because the transform
            // works on whatever array the source leaves in outData.
            _sourceRaster.Resample(args, ref outData);
            TransformInPlace(outData);

        }

        public float SamplePoint(Point query)
        {
            throw new NotImplementedException();
        }

        public float[] SamplePoints(IList<Point> points)
        {
            throw new NotImplementedException();
        }

        private void TransformInPlace(float[] buf)
        {
            // This is passed to SmartFor as its threshold; when parallel use is not intended it is
            // raised to int.MaxValue.
            int threshold = 4_000;

            if (ParallelIntent != Utility.ParallelizationIntent.UseParallel)
                threshold = int.MaxValue;

            if (NoDataValue.HasValue)
            {
                // The nodata value is read once so the lambda compares against a captured local
                // instead of the property on every cell.
                float nodata = NoDataValue.Value;
                Utility.Parallel.SmartFor(buf.Length, (start, end) =>
                {
                    // The end index is inclusive, so each chunk handles cells start through end.
                    for (int i = start; i <= end; i++)
                    {
                        // Nodata cells are skipped so the function cannot turn missing data into
                        // an apparently valid value.
                        if (buf[i] != nodata)
                            buf[i] = _modificationFunc(buf[i]);
                    }
                }, threshold);
            }
            else
            {
                Utility.Parallel.SmartFor(buf.Length, (start, end) =>
                {
                    for (int i = start; i <= end; i++)
                    {
                        // When the source has no nodata value, the function is applied to every
                        // cell.
                        buf[i] = _modificationFunc(buf[i]);
                    }
                }, threshold);
            }
        }

        public PairedData.IProfile<float> CutLine(Polyline pl, InterpolationMode mode)
        {
            throw new NotImplementedException();
        }

        public PairedData.IProfile<float>[] CutLines(IList<Polyline> lines, InterpolationMode mode)
        {
            throw new NotImplementedException();
        }
    }

    public class MaskedRasterModifier : IRaster<float>
    {
        private Extent _clipExtent;

        private readonly IRaster<float> _sourceRaster;


        public RasterDefinition RasterDefinition => _sourceRaster.RasterDefinition;

        /// <summary>
        /// Only the valid extent is narrowed, through Intersection with the clip extent; the
        /// definition and nodata value pass through unchanged.
        /// </summary>
        public Extent ValidExtent => _sourceRaster.ValidExtent.Intersection(_clipExtent);

        public float? NoDataValue => _sourceRaster.NoDataValue;

        public MaskedRasterModifier(IRaster<float> src, Extent clipExtent)
        {
            _sourceRaster = src;
            _clipExtent = clipExtent;
        }

        public void Resample(ResampleArgs args, ref float[] outData)
        {
            throw new NotImplementedException();
        }

        public float SamplePoint(Point query)
        {
            throw new NotImplementedException();
        }

        public float[] SamplePoints(IList<Point> points)
        {
            throw new NotImplementedException();
        }
    }
}
