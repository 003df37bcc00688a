namespace Geospatial.Transformers
{
    public static class IValueTransformerExtensions
    {
        /// <summary>
        /// Applies the value transformer to a 2d array by flattening it row by row, transforming the values
        /// and copying them back into the array.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="xf"></param>
        /// <param name="buffer"></param>
        /// <param name="ndv"></param>
        public static void Transform<T>(this IValueTransformer<T> xf, T[,] buffer, T? ndv) where T : struct
        {
            var rows = buffer.GetLength(0);
            var cols = buffer.GetLength(1);
            var flatBuffer = new T[rows*cols];
            for (int row = 0; row < rows; row++)
            {
                for (int col = 0; col < cols; col++)
                {
                    flatBuffer[row*cols + col] = buffer[row, col];
                }
            }

            xf.Transform(flatBuffer, ndv);

            for (int row = 0; row < rows; row++)
            {
                for (int col = 0; col < cols; col++)
                {
                    buffer[row, col] = flatBuffer[row*cols + col];
                }
            }
        }
    }
}
