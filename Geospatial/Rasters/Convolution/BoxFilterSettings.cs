/*
 * Holds box filter parameters in a plain struct whose default is all zeros.
 */
namespace Geospatial.Rasters.Convolution
{
    public struct BoxFilterSettings
    {
        public int BoxRadius;
        public float Scale, Offset;
        public int Taper;
    }
}
