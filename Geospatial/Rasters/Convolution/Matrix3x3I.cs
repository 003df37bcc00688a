namespace Geospatial.Rasters.Convolution
{
    public struct Matrix3x3I
    {
        public int TopLeft;
        public int TopMid;
        public int TopRight;
        public int MidLeft;
        public int Pixel;
        public int MidRight;
        public int BotLeft;
        public int BotMid;
        public int BotRight;
        public int Factor;
        public int Offset;

        /// <summary>
        /// Factor starts at 1 and Offset at 0. default(Matrix3x3I) leaves Factor at 0.
        /// </summary>
        public Matrix3x3I(int tL, int tM, int tR, int mL, int mM, int mR, int bL, int bM, int bR)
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

        /// <summary>
        /// Changes only the nine weights, not Factor or Offset.
        /// </summary>
        public void SetAll(int nVal)
        {
            BotRight = BotMid = BotLeft = MidRight = Pixel = MidLeft = TopRight = TopMid = TopLeft = nVal;
        }

        /// <summary>
        /// Creates all of the parameters of the 3x3 filter convolution matrix for a Gaussian blur transformation.
        /// </summary>
        /// <returns>A Matrix3x3I struct containing the 3x3 Gaussian blur convolution.</returns>
        public static Matrix3x3I Gaussian()
        {
            // Weights sum to 16. Factor stays 1 and Offset stays 0.
            return new Matrix3x3I(1, 2, 1, 2, 4, 2, 1, 2, 1);
        }
    }
}
