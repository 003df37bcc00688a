using System.ComponentModel;

namespace Geospatial.Rasters {
    /// <summary>
    /// Numeric values are explicit for persistence; Description gives the step shown to users, in
    /// decimal or binary fractions.
    /// </summary>
    public enum RoundTo {
        [Description("None")]
        None = 0,
        [Description("1/10")]
        Tenths = 1,
        [Description("1/100")]
        Hundredths = 2,
        [Description("1/1000")]
        Thousandths = 3,
        [Description("1/16")]
        Sixteenths = 4,
        [Description("1/32")]
        ThirtySeconds = 5,
        [Description("1/64")]
        SixtyFourths = 6,
        [Description("1/128")]
        HundredTwentyEighths = 7,
        [Description("1/1024")]
        ThousandTwentyFourths = 8,
        // Other names for the steps above, as TiffAssist and the terrain export name them. Millimeters7 is
        // 1/128 (about 7.8 mm on metres), Feet5 is 1/32 foot. A reader holds UNDEFINED until the file names a step.
        [Description("None")] NoRounding = 0,
        [Description("None")] Zero = 0,
        [Description("1/10")] OneDecimal = 1,
        [Description("1/10")] Decimal1 = 1,
        [Description("1/100")] TwoDecimals = 2,
        [Description("1/100")] Decimal2 = 2,
        [Description("1/1000")] ThreeDecimals = 3,
        [Description("1/1000")] Decimal3 = 3,
        [Description("1/16")] Nearest16 = 4,
        [Description("1/32")] Nearest32 = 5,
        [Description("1/32")] Feet5 = 5,
        [Description("1/64")] Nearest64 = 6,
        [Description("1/128")] OneTwentyEighths = 7,
        [Description("1/128")] Nearest128 = 7,
        [Description("1/128")] Millimeters7 = 7,
        [Description("1/1024")] OneThousandTwentyFourths = 8,
        [Description("1/1024")] Nearest1024 = 8,
        UNDEFINED = -1
    }
}
