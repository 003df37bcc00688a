/*
 * Combines two registered rasters cell by cell with a two-argument function, producing a raster of
 * another value type. The constructor rejects null arguments and unregistered inputs, then takes
 * rasterA's definition and its full extent. Resample prepares the caller's buffer and finds the
 * source pixels under the requested extent. It reads both sources over that sub-grid, applies the
 * function in parallel, and resamples the combined grid into the buffer; only float output reaches
 * that last step.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Geospatial.Vectors;
using Utility;

namespace Geospatial.Rasters.Modifiers
{
    /// <summary>
    /// This function takes two arbitrary rasters and compares their values
    /// </summary>
    /// <typeparam name="TIn">The raster that is being operated on.</typeparam>
    public class RegisteredRasterModifier<TIn, TOut> : IRaster<TOut>, ISurface<TOut> where TIn : struct where TOut : struct
    {
        private readonly IRaster<TIn> _rasterA;
        private readonly IRaster<TIn> _rasterB;

        private Func<TIn, TIn, TOut> _modifier;
        public Extent ValidExtent { get; }

        /// <summary>
        /// This value is only used to fill the output buffer; the modifier receives every source
        /// value, including source nodata cells, and must handle them itself.
        /// </summary>
        public TOut? NoDataValue { get; set; }

        public RasterDefinition RasterDefinition { get; }

        public RegisteredRasterModifier(IRaster<TIn> rasterA, IRaster<TIn> rasterB, Func<TIn, TIn, TOut> modifier, TOut? noDataValue = null)
        {
            if (rasterA == null || rasterB == null || modifier == null)
                throw new ArgumentNullException();

            // The registration check uses a tolerance of 1e-05.
            if (!rasterA.RasterDefinition.IsRegistered(rasterB.RasterDefinition, 1e-05))
                throw new ArgumentException("Rasters are not registered with eachother.");

            _rasterA = rasterA;
            _rasterB = rasterB;
            _modifier = modifier;
            NoDataValue = noDataValue;

            if (!ReferenceEquals(rasterA.RasterDefinition, rasterB.RasterDefinition))
            {
                throw new NotImplementedException("This math is a bit harder");
            }


            this.RasterDefinition = rasterA.RasterDefinition;
            // The valid extent is the whole definition extent, not the sources' own valid extents.
            this.ValidExtent = this.RasterDefinition.Extent;
        }

        public void Resample(ResampleArgs args, ref TOut[] outData)
        {
            // When NoDataValue is null the buffer is filled with default(TOut), which is 0 for
            // float.
            args.EnsureBuffer(ref outData, NoDataValue.GetValueOrDefault());
            ResampleInternal(args, outData);
        }


        private void ResampleInternal(ResampleArgs args, TOut[] outData)
        {
            // PartialPixelCovered keeps cells that are only partly inside the requested extent.
            PixelRange range = RasterDefinition.GetPixelRange(args.Raster.Extent, PixelRangeOptions.PartialPixelCovered);

            // A null range means nothing overlaps the request, so the buffer keeps the fill from
            // EnsureBuffer.
            if (range.IsNull())
                return;

            RasterDefinition def = RasterDefinition.GetSubRaster(range);

            TIn[] srcDataA = null;
            TIn[] srcDataB = null;
            // Both sources are read at Nearest on the same sub-grid, so index i refers to the same
            // cell in each array. Interpolation in the caller's mode happens later in
            // RasterOperations.Resample.
            ResampleArgs srcArgs = new ResampleArgs(def, InterpolationMode.Nearest);

            // Null arrays are passed by ref so each source allocates a buffer sized to the
            // sub-raster.
            _rasterA.Resample(srcArgs, ref srcDataA);
            _rasterB.Resample(srcArgs, ref srcDataB);

            TOut[] data = new TOut[srcDataA.Length];

            Utility.Parallel.SmartFor(def.CellCount, (start, end) =>
            {
                for (int i = start; i <= end; i++)
                {
                    data[i] = _modifier(srcDataA[i], srcDataB[i]);
                }
            }, 4000);

            // The as casts succeed only because TOut is float at runtime here; other output types
            // do not reach this step.
            if (typeof(TOut) == typeof(float))
            {
                float[] castData = data as float[];
                float[] castOut = outData as float[];
                RasterOperations.Resample(def, castData, args, ref castOut);
            }
            else
                throw new NotImplementedException();

        }

        public TOut SamplePoint(Point point)
        {
            throw new NotImplementedException();
        }

        public TOut[] SamplePoints(IList<Point> points)
        {
            throw new NotImplementedException();
        }

        public PairedData.IProfile<TOut> CutLine(Polyline pl, InterpolationMode mode)
        {
            throw new NotImplementedException();
        }

        public PairedData.IProfile<TOut>[] CutLines(IList<Polyline> lines, InterpolationMode mode)
        {
            throw new NotImplementedException();
        }
    }
}
