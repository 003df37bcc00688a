/*
 * An analytic velocity field whose X and Y parts are each the sine or cosine of the point's X or
 * Y. Mode picks the mix and is public, so it can change between calls.
 */
using System;

namespace Geospatial.VelocityFields
{
    using Geospatial.Vectors;

    /// <summary>
    /// Created to facilitate testing of the Runge Kutta algorithm
    /// </summary>
    public class SinStaticVelocityField : IStaticVelocityField
    {
        public SinMode Mode { get; set; }

        public SinStaticVelocityField(SinMode mode)
        {
            Mode = mode;
        }

        public Vector GetVelocity(Point point)
        {
            // All four terms are computed on every call whatever the Mode; the coordinates are
            // taken as radians.
            double sinx = Math.Sin(point.X);
            double siny = Math.Sin(point.Y);
            double cosx = Math.Cos(point.X);
            double cosy = Math.Cos(point.Y);

            // Case names read X part then Y part: SinXCosY gives (sin x, cos y) and SinYCosX gives
            // (sin y, cos x). At (π/2, 0), SinXCosY gives (1, 1).
            switch (Mode)
            {
                case SinMode.SinXSinY:
                    return new Vector(sinx, siny);
                case SinMode.SinXCosY:
                    return new Vector(sinx, cosy);
                case SinMode.CosXSinY:
                    return new Vector(cosx, siny);
                case SinMode.CosXCosY:
                    return new Vector(cosx, cosy);

                case SinMode.SinYSinX:
                    return new Vector(siny, sinx);
                case SinMode.SinYCosX:
                    return new Vector(siny, cosx);
                case SinMode.CosYSinX:
                    return new Vector(cosy, sinx);
                case SinMode.CosYCosX:
                    return new Vector(cosy, cosx);


                // These groups read only one coordinate, so the field varies along a single axis.
                case SinMode.SinXSinX:
                    return new Vector(sinx, sinx);
                case SinMode.SinXCosX:
                    return new Vector(sinx, cosx);
                case SinMode.CosXSinX:
                    return new Vector(cosx, sinx);
                case SinMode.CosXCosX:
                    return new Vector(cosx, cosx);


                case SinMode.SinYSinY:
                    return new Vector(siny, siny);
                case SinMode.SinYCosY:
                    return new Vector(siny, cosy);
                case SinMode.CosYSinY:
                    return new Vector(cosy, siny);
                case SinMode.CosYCosY:
                    return new Vector(cosy, cosy);

                // Any mode value not listed throws.
                default:
                    throw new NotImplementedException();
            }
        }
    }
}
