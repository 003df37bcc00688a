/*
 * Holds the nine cells of a 3x3 neighbourhood or kernel for any value type, named by row and
 * column, with the centre called Pixel. The constructor takes the cells row by row, and SetAll
 * fills all nine with one value.
 */
namespace Geospatial.Rasters.Convolution
{
    public struct Matrix3x3<T> where T : struct
    {
        public T TopLeft;
        public T TopMid;
        public T TopRight;
        public T MidLeft;
        public T Pixel;
        public T MidRight;
        public T BotLeft;
        public T BotMid;
        public T BotRight;

        public Matrix3x3(T tL, T tM, T tR, T mL, T mM, T mR, T bL, T bM, T bR)
        {
            TopLeft = tL;
            TopMid = tM;
            TopRight = tR;
            MidLeft = mL;
            Pixel = mM;
            MidRight = mR;
            BotLeft = bL;
            BotMid = bM;
            BotRight = bR;
        }

        public void SetAll(T nVal)
        {
            BotRight = BotMid = BotLeft = MidRight = Pixel = MidLeft = TopRight = TopMid = TopLeft = nVal;
        }
    }
}
