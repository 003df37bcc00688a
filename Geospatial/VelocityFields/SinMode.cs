/*
 * Lists sixteen sine and cosine pairings over X and Y, numbered in hexadecimal.
 */
using Geospatial.Vectors;

namespace Geospatial.VelocityFields
{
    public enum SinMode
    {
        SinXSinY, // 0
        SinXCosY, // 1
        CosXSinY, // 2
        CosXCosY, // 3
        SinYSinX, // 4
        SinYCosX, // 5
        CosYSinX, // 6
        CosYCosX, // 7
        /// <summary>
        /// From 8 to B both terms use X; from C to F both use Y.
        /// </summary>
        SinXSinX, // 8
        SinXCosX, // 9
        CosXSinX, // A
        CosXCosX, // B
        SinYSinY, // C
        SinYCosY, // D
        CosYSinY, // E
        CosYCosY  // F
    }
}
