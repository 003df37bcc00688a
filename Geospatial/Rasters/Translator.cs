using Utility.DataStructures;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Converts a value from one type to another.
    /// </summary>
    /// <typeparam name="TIn"></typeparam>
    /// <typeparam name="TOut"></typeparam>
    public class Translator<TIn, TOut>
    {
        private readonly System.Action<IArray<TIn>, IArray<TOut>> _translateMass;

        /// <summary>
        /// Constructs a translator from a function that translate arrays.
        /// This can potentially be more efficient that translating one element at a time
        /// </summary>
        /// <param name="translate"></param>
        public Translator(System.Action<IArray<TIn>, IArray<TOut>> translate)
            => _translateMass = translate;

        /// <summary>
        /// Constructs a translator from a function that translate a single value.
        /// </summary>
        /// <param name="translate"></param>
        public Translator(System.Func<TIn, TOut> translate)
        {
            // Only the input count drives the loop, so the output array must already hold at least
            // as many elements as the input.
            _translateMass = (arrIn, arrOut) =>
            {
                for (var i = 0; i < arrIn.Count; i++)
                {
                    arrOut[i] = translate(arrIn[i]);
                }
            };
        }

        /// <summary>
        /// Translate a single value
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public TOut Translate(TIn value)
        {
            // A single value goes through one-element arrays so both constructors share the same
            // mass translation path.
            var inArr = new[] { value };
            var outArr = new TOut[1];
            _translateMass(inArr.Wrapped(), outArr.Wrapped());
            return outArr[0];
        }

        /// <summary>
        /// Translate an array of values.
        /// </summary>
        /// <param name="inValues"></param>
        /// <param name="outValues"></param>
        public void Translate(TIn[] inValues, ref TOut[] outValues)
        {
            // The output is passed by ref so it can be replaced with an array matching the input
            // length.
            Utility.Buffers.EnsureArraySize(ref outValues, inValues.Length);
            _translateMass(inValues.Wrapped(), outValues.Wrapped());
        }

        /// <summary>
        /// Translate a rectangular array of values.
        /// </summary>
        /// <param name="inValues"></param>
        /// <param name="outValues"></param>
        public void Translate(TIn[,] inValues, ref TOut[,] outValues)
        {
            // Same as the one-dimensional case, but sized along both dimensions.
            Utility.Buffers.EnsureArraySize(ref outValues, inValues.GetLength(0), inValues.GetLength(1));
            _translateMass(inValues.Wrapped(), outValues.Wrapped());
        }
    }

}
