using System.Runtime.InteropServices;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Parameters used to make formatting elevation requests less cumbersome
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct SamplingParams
    {
        /// <summary>
        /// default(SamplingParams) has ratio 0 and reports null. Constructed values default to a
        /// ratio of 1.
        /// </summary>
        public bool IsNull() => ResampleCellSizeRatio == 0.0f;

        /// <summary>
        /// Both use nearest sampling and differ only in whether the buffer is first filled with no
        /// data.
        /// </summary>
        public static readonly SamplingParams Default = new(InterpolationMode.Nearest, true);
        public static readonly SamplingParams WithoutBufferClear = new(InterpolationMode.Nearest, false);

        public InterpolationMode Mode { get; }
        public float ResampleCellSizeRatio { get; }
        public bool InitializeBufferToNoData { get; }

        /// <summary>
        /// These modes read cells around the sample point, so callers need neighbouring data
        /// available.
        /// </summary>
        public bool InterpolationModeRequiresNeighboringCells
        {
            get
            {
                return Mode == InterpolationMode.AreaAveraged ||
                       Mode == InterpolationMode.Hybrid ||
                       Mode == InterpolationMode.Linear ||
                       Mode == InterpolationMode.Smooth;
            }
        }


        public SamplingParams(InterpolationMode mode, bool initBufferToNDV, float resampleCSRatio = 1.0f)
        {
            Mode = mode;
            InitializeBufferToNoData = initBufferToNDV;
            ResampleCellSizeRatio = resampleCSRatio;
        }

        /// <summary>
        /// By default, we nuke the request buffer each time it's passed.  This method creates a copy that 
        ///     will not initialize the buffer (used for computing.min/max elev across multiple tiles.
        /// </summary>
        /// <returns></returns>
        public SamplingParams CloneWithoutBufferClear()
        {
            return new SamplingParams(Mode, false, ResampleCellSizeRatio);
        }
    }
}
