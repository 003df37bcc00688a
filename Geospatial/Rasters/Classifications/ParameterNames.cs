/*
 * Defines the fixed parameter name strings used by raster classifications, grouped by infiltration
 * method, with arrays that pair each name with a units label. Each method class keeps parallel
 * arrays. Entry i of a units array belongs to entry i of the matching name array, so both must
 * keep the same length and order. Units labels come from SharedData properties, and the arrays
 * copy whatever those properties return when the class is first initialized.
 */
namespace Geospatial.Rasters.Classifications
{
    public static class ParameterNames
    {
        public const string ManningsN = "ManningsN";

        public static class InfiltrationVariables
        {
            /// <summary>
            /// This name sits outside the method classes, so none of the All or Mandatory arrays
            /// below include it.
            /// </summary>
            public const string PercentImpervious = "Percent Impervious";

            public static class DeficitConstantLoss
            {
                public const string MaximumDeficit = "Maximum Deficit";
                public const string InitialDeficit = "Initial Deficit";
                public const string PotentialPercolationRate = "Potential Percolation Rate";

                /// <summary>
                /// The units properties read SharedData on every call, so they follow its current
                /// value. The arrays below hold the value read once, at type initialization.
                /// </summary>
                public static string MaximumDeficitUnits
                {
                    get { return SharedData.SuperShortLengthUnits; }
                }

                public static string InitialDeficitUnits
                {
                    get { return SharedData.SuperShortLengthUnits; }
                }

                public static string PotentialPercolationRateUnits
                {
                    get { return SharedData.SuperShortLengthHourlyUnits; }
                }

                /// <summary>
                /// Static field initializers run in textual order once the constants are available.
                /// The units array below calls the properties at that moment, so each label is
                /// captured a single time.
                /// </summary>
                public static readonly string[] AllVariables = new string[]
                {
                    MaximumDeficit,
                    InitialDeficit,
                    PotentialPercolationRate
                };

                /// <summary>
                /// This array is parallel to AllVariables. All three parameters have a length-based
                /// unit: two use the plain label and the percolation rate uses the hourly one.
                /// </summary>
                public static readonly string[] AllVariablesUnits = new string[]
                {
                    MaximumDeficitUnits,
                    InitialDeficitUnits,
                    PotentialPercolationRateUnits
                };

                /// <summary>
                /// Holds the same three names, in the same order, as AllVariables, so every
                /// parameter of this method is required.
                /// </summary>
                public static readonly string[] MandatoryVariables = new string[]
                {
                    MaximumDeficit,
                    InitialDeficit,
                    PotentialPercolationRate
                };

                public static readonly string[] MandatoryVariablesUnits = new string[]
                {
                    MaximumDeficitUnits,
                    InitialDeficitUnits,
                    PotentialPercolationRateUnits
                };
            }

            public static class SCSCurveNumber
            {
                public const string CurveNumber = "Curve Number";
                /// <summary>
                /// The constant's name says initial abstraction, but the stored text is
                /// "Abstraction Ratio", and any string comparison has to use that text.
                /// </summary>
                public const string InitialAbstractionRatio = "Abstraction Ratio";
                public const string MinInfilRate = "Minimum Infiltration Rate";

                public static string MinInfilRateUnits
                {
                    get { return SharedData.SuperShortLengthHourlyUnits; }
                }

                public static readonly string[] AllVariables = new string[]
                {
                    CurveNumber,
                    InitialAbstractionRatio,
                    MinInfilRate
                };

                /// <summary>
                /// The curve number and abstraction ratio get an empty string in place of a units
                /// label. This keeps the positions aligned with AllVariables.
                /// </summary>
                public static readonly string[] AllVariablesUnits = new string[]
                {
                    "",
                    "",
                    MinInfilRateUnits
                };

                /// <summary>
                /// This set leaves out the minimum infiltration rate. The mandatory arrays are
                /// therefore two entries long while the All arrays have three, so index 2 exists
                /// only in the All arrays.
                /// </summary>
                public static readonly string[] MandatoryVariables = new string[]
                {
                    CurveNumber,
                    InitialAbstractionRatio
                };

                public static readonly string[] MandatoryVariablesUnits = new string[]
                {
                    "",
                    ""
                };
            }

            public static class GreenAmpt
            {
                public const string WettingFrontSuction = "Wetting Front Suction";
                public const string SaturatedHydraulicConductivity = "Saturated Hydraulic Conductivity";
                public const string InitialSoilWaterContent = "Initial Soil Water Content";
                public const string SaturatedSoilWaterContent = "Saturated Soil Water Content";
                public const string ResidualSoilWaterContent = "Residual Soil Water Content";
                public const string PoreSizeDistribution = "Pore Size Distribution Index";

                public static string WettingFrontSuctionUnits
                {
                    get { return SharedData.SuperShortLengthUnits; }
                }

                public static string SaturatedHydraulicConductivityUnits
                {
                    get { return SharedData.SuperShortLengthHourlyUnits; }
                }

                public static readonly string[] AllVariables = new string[]
                {
                    WettingFrontSuction,
                    SaturatedHydraulicConductivity,
                    InitialSoilWaterContent,
                    SaturatedSoilWaterContent,
                    ResidualSoilWaterContent,
                    PoreSizeDistribution
                };

                /// <summary>
                /// Only the first two entries have units labels. The four soil water and pore size
                /// entries take empty strings, keeping the order of AllVariables.
                /// </summary>
                public static readonly string[] AllVariablesUnits = new string[]
                {
                    WettingFrontSuctionUnits,
                    SaturatedHydraulicConductivityUnits,
                    "",
                    "",
                    "",
                    ""
                };

                /// <summary>
                /// The base set is the first four names of AllVariables, leaving out residual soil
                /// water content and the pore size distribution index.
                /// </summary>
                public static readonly string[] MandatoryVariablesBase = new string[]
                {
                    WettingFrontSuction,
                    SaturatedHydraulicConductivity,
                    InitialSoilWaterContent,
                    SaturatedSoilWaterContent
                };

                public static readonly string[] MandatoryVariablesBaseUnits = new string[]
                {
                    WettingFrontSuctionUnits,
                    SaturatedHydraulicConductivityUnits,
                    "",
                    ""
                };

                /// <summary>
                /// Lists the same four names, in the same order, as MandatoryVariablesBase, and its
                /// units array matches MandatoryVariablesBaseUnits.
                /// </summary>
                public static readonly string[] MandatoryVariablesGASR = new string[]
                {
                    WettingFrontSuction,
                    SaturatedHydraulicConductivity,
                    InitialSoilWaterContent,
                    SaturatedSoilWaterContent
                };

                public static readonly string[] MandatoryVariablesGASRUnits = new string[]
                {
                    WettingFrontSuctionUnits,
                    SaturatedHydraulicConductivityUnits,
                    "",
                    ""
                };

                /// <summary>
                /// This is the largest required set: every name in AllVariables, in the same order.
                /// Its units array therefore matches AllVariablesUnits entry for entry.
                /// </summary>
                public static readonly string[] MandatoryVariablesGAR = new string[]
                {
                    WettingFrontSuction,
                    SaturatedHydraulicConductivity,
                    InitialSoilWaterContent,
                    SaturatedSoilWaterContent,
                    ResidualSoilWaterContent,
                    PoreSizeDistribution
                };

                public static readonly string[] MandatoryVariablesGARUnits = new string[]
                {
                    WettingFrontSuctionUnits,
                    SaturatedHydraulicConductivityUnits,
                    "",
                    "",
                    "",
                    ""
                };
            }
        }
    }
}
