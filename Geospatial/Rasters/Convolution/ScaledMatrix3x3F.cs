/*
 * Float 3x3 kernel like Matrix3x3F, with Factor and Offset fields alongside the nine cells.
 */
namespace Geospatial.Rasters.Convolution
{
    public struct ScaledMatrix3x3F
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
        /// <summary>
        /// The constructor sets Factor to 1 and Offset to 0, while default(ScaledMatrix3x3F) leaves
        /// Factor at 0. SetAll changes only the nine cells.
        /// </summary>
        public float Factor;
        public float Offset;

        public ScaledMatrix3x3F(float tL, float tM, float tR, float mL, float mM, float mR, float bL, float bM, float bR)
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
            Factor = 1;
            Offset = 0;
        }

        public void SetAll(float nVal)
        {
            BotRight = BotMid = BotLeft = MidRight = Pixel = MidLeft = TopRight = TopMid = TopLeft = nVal;
        }

        public static ScaledMatrix3x3F Gaussian()
        {
            // Uses the same 1-2-1 weights summing to 16, with Factor left at 1.
            return new ScaledMatrix3x3F(1, 2, 1, 2, 4, 2, 1, 2, 1);
        }
    }
}
