/*
 * Float 3x3 kernel with the same row-by-row cell layout as Matrix3x3<T>, plus a Gaussian preset.
 */
namespace Geospatial.Rasters.Convolution
{
    public struct Matrix3x3F
    {
        public float TopLeft;
        public float TopMid;
        public float TopRight;
        public float MidLeft;
        public float Pixel;
        public float MidRight;
        public float BotLeft;
        public float BotMid;
        public float BotRight;

        public Matrix3x3F(float tL, float tM, float tR, float mL, float mM, float mR, float bL, float bM, float bR)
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

        public void SetAll(float nVal)
        {
            BotRight = BotMid = BotLeft = MidRight = Pixel = MidLeft = TopRight = TopMid = TopLeft = nVal;
        }

        public static Matrix3x3F Gaussian()
        {
            // The weights 1 2 1 / 2 4 2 / 1 2 1 sum to 16 and are stored unnormalized, so taking
            // an average with them needs a division by 16.
            return new Matrix3x3F(1, 2, 1, 2, 4, 2, 1, 2, 1);
        }
    }
}
