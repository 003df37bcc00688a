/*
 * Wraps an input raster and converts its values to another value type through one bulk translate
 * action. Resampling, point sampling and the direct Translate calls all run that same action over
 * whole arrays. The raster definition and valid extent are read straight from the input, while
 * NoDataValue belongs to this wrapper alone.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.Vectors;
using Utility.DataStructures;

namespace Geospatial.Rasters.Modifiers
{
    public class TranslateRasterModifier<TIn, TOut> : IRaster<TOut> where TIn : struct where TOut : struct
    {
        private readonly IRaster<TIn> _input;
        private readonly Action<IArray<TIn>, IArray<TOut>> _translateMass;
        public RasterDefinition RasterDefinition
        {
            get { return _input.RasterDefinition; }
        }

        public Extent ValidExtent
        {
            get { return _input.ValidExtent; }
        }

        public TOut? NoDataValue { get; set; }

        public TranslateRasterModifier(IRaster<TIn> input, Action<IArray<TIn>, IArray<TOut>> translate)
        {
            _input = input;
            _translateMass = translate;
        }

        /// <summary>
        /// Turns a per-value function into a bulk action that loops over the input's Count and
        /// writes the result at the same index of the output.
        /// </summary>
        public TranslateRasterModifier(IRaster<TIn> input, Func<TIn, TOut> translate)
        {
            _input = input;
            _translateMass = (arrIn, arrOut) =>
                {
                    for (int i = 0; i < arrIn.Count; i++)
                        arrOut[i] = translate(arrIn[i]);
                };
        }

        /// <summary>
        /// Prepares outData for args filled with NoDataValue, or with default when none is set. The
        /// input buffer starts null on every call, so the input resamples into a buffer of its own,
        /// and the action then translates that buffer into outData.
        /// </summary>
        public virtual void Resample(ResampleArgs args, ref TOut[] outData)
        {
            args.EnsureBuffer(ref outData, NoDataValue ?? default(TOut));
            TIn[] buffer = null;
            _input.Resample(args, ref buffer);
            _translateMass(buffer.Wrapped(), outData.Wrapped());
        }

        public TOut[] SamplePoints(IList<Point> points)
        {
            TIn[] values = _input.SamplePoints(points).ToArray();
            TOut[] output = new TOut[values.Length];
            _translateMass(values.Wrapped(), output.Wrapped());
            return output;
        }

        /// <summary>
        /// Runs the bulk action over one-element arrays, so a single value gets exactly the same
        /// treatment as an array.
        /// </summary>
        public TOut Translate(TIn value)
        {
            TIn[] oneVal = new[] { value };
            TOut[] oneResult = new TOut[1];
            _translateMass(oneVal.Wrapped(), oneResult.Wrapped());
            return oneResult[0];
        }

        public void Translate(TIn[] inValues, ref TOut[] outValues)
        {
            Utility.Buffers.EnsureArraySize(ref outValues, inValues.Length);
            _translateMass(inValues.Wrapped(), outValues.Wrapped());
        }

        public void Translate(TIn[,] inValues, ref TOut[,] outValues)
        {
            Utility.Buffers.EnsureArraySize(ref outValues, inValues.GetLength(0), inValues.GetLength(1));
            _translateMass(inValues.Wrapped(), outValues.Wrapped());
        }
    }
}
