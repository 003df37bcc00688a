using System;
using System.Collections.Generic;
using System.Windows.Media;

namespace GARNEMEX.Plotting.Core.DataModel
{
    /// <summary>
    /// Random line class provides consistent random colors
    /// Generating a line style is less expensive with a cached random line style
    /// </summary>
    public static class RandomLineColor
    {
        #region Fields

        private static readonly Random RNG;

        // The random color algorithm used to create random colors has been adjusted to be more application aware
        // The main cause of this adjustment is the white/black backgrounds of plots. Earlier implementations had
        // a limited, yet useful list of color names which can all be used in a Plot, regardless of the background
        // With raw RGB values, too many line colors are just to close to be ideal randoms for use in a plot.
        // To get around this issue, only select items defined in this Color List are used to randomly fill in
        // For a wider color list, see this resource page for Direct X colors: https://learn.microsoft.com/en-us/dotnet/api/system.windows.media.colors
        //
        // HOWEVER, if you need true random line colors that are not guaranteed to be distinct and visible, NextRandom
        // can be used for RGB random values.
        private static readonly List<Color> COLOR_LIST;
        /// <summary>
        /// The position in COLOR_LIST that Next returns; it wraps back to 0 at the end of the list.
        /// </summary>
        private static int ColorIndex;

        #endregion Fields

        static RandomLineColor()
        {
            RNG = new Random();

            COLOR_LIST = new List<Color>();

            ColorIndex = 0;

            //Color MUST be added to the GetRandomList Method in Test project if it needs test coverage
            // Mid-tone colours that stand out from each other on a white and on a black background.
            COLOR_LIST.Add(Colors.Red);
            COLOR_LIST.Add(Colors.DodgerBlue);
            COLOR_LIST.Add(Colors.LimeGreen);
            COLOR_LIST.Add(Colors.DarkOrange);
            COLOR_LIST.Add(Colors.Magenta);
            COLOR_LIST.Add(Colors.DarkTurquoise);
            COLOR_LIST.Add(Colors.Goldenrod);
            COLOR_LIST.Add(Colors.MediumPurple);

            // Starts at a random position so separate runs do not always begin with the same
            // colour.
            ColorIndex = RNG.Next(0, COLOR_LIST.Count);
        }

        #region Public Methods

        /// <summary>
        /// Returns the next Random Color from a list of available, visible entries
        /// </summary>
        /// <returns>A Color Struct containing an ARGS color</returns>
        public static Color Next()
        {
            var rv = COLOR_LIST[ColorIndex];

            ColorIndex++;
            // Wraps so that Next cycles the list indefinitely, repeating colours once every entry
            // has been used.
            if (ColorIndex >= COLOR_LIST.Count)
                ColorIndex = 0;

            return rv;
        }

        /// <summary>
        /// Provide true color a RNG Color.  
        /// NOTE: This color cannot gurantee that it will be visible in any particular plot
        /// background, and may be mistaken for another random.
        /// </summary>
        /// <returns></returns>
        public static Color NextRandom()
        {
            var rgb = new byte[3];
            // Three random bytes give the R, G and B parts; alpha stays 255, so the colour is
            // always opaque.
            RNG.NextBytes(rgb);

            return Color.FromRgb(rgb[0], rgb[1], rgb[2]);
        }
        #endregion Public Methods
    }
}
