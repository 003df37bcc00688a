/*
 * Integer 5x5 kernel whose 25 cells run row by row in the same order as the constructor's
 * parameters, with a Factor and an Offset alongside the cells.
 */
namespace Geospatial.Rasters.Convolution
{
    public struct Matrix5x5
    {
        public int WayTopLeft;
        public int TopLeft;
        public int TopMid;
        public int TopRight;
        public int WayTopRight;
        public int WayTMLeft;
        public int TMLeft;
        public int TMMid;
        public int TMRight;
        public int WayTMRight;
        public int WayMidLeft;
        public int MidLeft;
        public int MidMid;
        public int MidRight;
        public int WayMidRight;
        public int WayMBLeft;
        public int MBLeft;
        public int MBMid;
        public int MBRight;
        public int WayMBRight;
        public int WayBotLeft;
        public int BotLeft;
        public int BotMid;
        public int BotRight;
        public int WayBotRight;
        /// <summary>
        /// The constructor sets Factor to 1 and Offset to 0. A default Matrix5x5 has both at 0
        /// instead, and SetAll leaves both untouched.
        /// </summary>
        public int Factor;
        public int Offset;

        /// <summary>
        /// Parameters follow the field order, five per row from top to bottom.
        /// </summary>
        public Matrix5x5(int wTL, int tL, int tM, int tR, int wTR, int wTML, int tmL, int tmM, int tmR, int wTMR, int wML, int mL, int mM, int mR, int wMR, int wMBL, int mbL, int mbM, int mbR, int wmbR, int wBL, int bL, int bM, int bR, int wBR)
        {
            WayTopLeft = wTL;
            TopLeft = tL;
            TopMid = tM;
            TopRight = tR;
            WayTopRight = wTR;
            WayTMLeft = wTML;
            TMLeft = tmL;
            TMMid = tmM;
            TMRight = tmR;
            WayTMRight = wTMR;
            WayMidLeft = wML;
            MidLeft = mL;
            MidMid = mM;
            MidRight = mR;
            WayMidRight = wMR;
            WayMBLeft = wMBL;
            MBLeft = mbL;
            MBMid = mbM;
            MBRight = mbR;
            WayMBRight = wmbR;
            WayBotLeft = wBL;
            BotLeft = bL;
            BotMid = bM;
            BotRight = bR;
            WayBotRight = wBR;
            Factor = 1;
            Offset = 0;
        }

        public void SetAll(int nVal)
        {
            WayTopLeft = TopLeft = TopMid = TopRight = WayTopRight = WayTMLeft = TMLeft = TMMid = TMRight = WayTMRight = WayMidLeft = MidLeft = MidMid = MidRight = WayMidRight = WayMBLeft = MBLeft = MBMid = MBRight = WayMBRight = WayBotLeft = BotLeft = BotMid = BotRight = WayBotRight = nVal;
        }

        /// <summary>
        /// Creates all of the parameters of the 5x5 filter convolution matrix for a Gaussian blur transformation.
        /// </summary>
        /// <returns>A Matrix5x5 struct containing the 5x5 Gaussian blur convolution.</returns>
        public static Matrix5x5 Gaussian()
        {
            // Symmetric weights peaking at 41 in the centre. The row sums are 17, 66, 107, 66 and
            // 17, totalling 273, and Factor stays 1 rather than holding that total.
            return new Matrix5x5(1, 4, 7, 4, 1, 4, 16, 26, 16, 4, 7, 26, 41, 26, 7, 4, 16, 26, 16, 4, 1, 4, 7, 4, 1);
        }
    }
}
