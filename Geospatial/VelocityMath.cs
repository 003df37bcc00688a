/*
 * Converts between direction-and-magnitude and x/y velocity parts, for single values, flat arrays
 * and 2-D grids. It also rescales or re-aims existing parts in place. Directions are degrees from
 * +y toward +x (clockwise with +y up). FromNorth uses the angle as given, and any other convention
 * negates both parts, reversing the vector. Array methods write into arrays the caller supplies
 * and skip cells whose inputs equal the no-data value, leaving their outputs as they were. With no
 * value given, NaN is used, and since no float equals NaN, nothing is skipped.
 */
using System;
using System.Threading.Tasks;

namespace Geospatial
{
    using Utility.Units;
    using Utility;
    using Geospatial.Vectors;

    public static class VelocityMath
    {
        /// <summary>
        /// Degrees to radians, π/180.
        /// </summary>
        private const double DEG_TO_RAD = 0.01745329252;

        /// <summary>
        /// Loop length comes from mag, so dir, vx and vy must be at least as long. Example,
        /// FromNorth with dir 90 and mag 2: vx 2, vy about 0; the other convention gives vx -2.
        /// </summary>
        public static void ConvertToVxVy(float[] dir, float[] mag, float[] vx, float[] vy, float? noDataValue, DirectionConvention dirConvention)
        {
            float ndv;
            if (noDataValue.HasValue)
                ndv = noDataValue.Value;
            else
                ndv = float.NaN;

            for (int i = 0; i < mag.Length; i++)
            {
                float m = mag[i];
                float d = dir[i];
                if (m != ndv && d != ndv)
                {
                    if (dirConvention == DirectionConvention.FromNorth)
                    {
                        vx[i] = (float)(Math.Sin((double)(d * DEG_TO_RAD)) * m);
                        vy[i] = (float)(Math.Cos((double)(d * DEG_TO_RAD)) * m);
                    }
                    else
                    {
                        vx[i] = (float)(Math.Sin((double)(d * DEG_TO_RAD)) * -m);
                        vy[i] = (float)(Math.Cos((double)(d * DEG_TO_RAD)) * -m);
                    }
                }
            }
        }

        public static void ConvertToVxVy(float[,] dir, float[,] mag, float[,] vx, float[,] vy, float? noDataValue, DirectionConvention dirConvention)
        {
            float ndv;
            if (noDataValue.HasValue)
                ndv = noDataValue.Value;
            else
                ndv = float.NaN;

            // Same rule over a grid, sized by mag's dimensions.
            for (int r = 0; r < mag.GetLength(0); r++)
            {
                for (int c = 0; c < mag.GetLength(1); c++)
                {
                    float m = mag[r, c];
                    float d = dir[r, c];
                    if (m != ndv && d != ndv)
                    {
                        if (dirConvention == DirectionConvention.FromNorth)
                        {
                            vx[r, c] = (float)(Math.Sin((double)(d * DEG_TO_RAD)) * m);
                            vy[r, c] = (float)(Math.Cos((double)(d * DEG_TO_RAD)) * m);
                        }
                        else
                        {
                            vx[r, c] = (float)(Math.Sin((double)(d * DEG_TO_RAD)) * -m);
                            vy[r, c] = (float)(Math.Cos((double)(d * DEG_TO_RAD)) * -m);
                        }
                    }
                }
            }
        }

        public static void ConvertToVxVy(float dir, float mag,
            DirectionConvention dirConvention, out float vx, out float vy)
        {
            if (dirConvention == DirectionConvention.FromNorth)
            {
                vx = (float)(Math.Sin((double)(dir * DEG_TO_RAD)) * mag);
                vy = (float)(Math.Cos((double)(dir * DEG_TO_RAD)) * mag);
            }
            else
            {
                vx = (float)(Math.Sin((double)(dir * DEG_TO_RAD)) * -mag);
                vy = (float)(Math.Cos((double)(dir * DEG_TO_RAD)) * -mag);
            }
        }

        /// <summary>
        /// Double-precision single value with no no-data handling; every input is converted.
        /// </summary>
        public static void ConvertToVxVy(double dir, double mag,
           DirectionConvention dirConvention, out double vx, out double vy)
        {
            if (dirConvention == DirectionConvention.FromNorth)
            {
                vx = Math.Sin((dir * DEG_TO_RAD)) * mag;
                vy = Math.Cos((dir * DEG_TO_RAD)) * mag;
            }
            else
            {
                vx = Math.Sin((dir * DEG_TO_RAD)) * -mag;
                vy = Math.Cos((dir * DEG_TO_RAD)) * -mag;
            }
        }

        public static void ConvertToMagDir(float[] vx, float[] vy, float[] dir, float[] mag,
            float? noDataValue, DirectionConvention dirConvention)
        {
            float ndv;
            if (noDataValue.HasValue)
                ndv = noDataValue.Value;
            else
                ndv = float.NaN;

            for (int i = 0; i < vx.Length; i++)
            {
                float x = vx[i];
                float y = vy[i];
                if (x != ndv && y != ndv)
                {
                    // The segment from the origin to (x, y) supplies the length and a bearing,
                    // which is treated as radians.
                    Segment vel = new Segment(0.0, 0.0, x, y);

                    mag[i] = (float)vel.Length;
                    double s = vel.Bearing;
                    // Radians to degrees, then 360 - s and the ±90 shift give this class's
                    // direction convention. The single correction each way brings s into [0, 360)
                    // only when it lies less than a full turn outside.
                    s /= DEG_TO_RAD;
                    s = 360 - s;
                    if (dirConvention == DirectionConvention.FromNorth)
                        s += 90;
                    else
                        s -= 90;

                    if (s < 0)
                        s += 360;
                    if (s >= 360)
                        s -= 360;

                    dir[i] = (float)s;
                }
            }
        }

        /// <summary>
        /// Same direction calculation as ConvertToMagDir, without writing magnitudes.
        /// </summary>
        public static void ConvertToDir(float[] vx, float[] vy, float[] dir,
            float? noDataValue, DirectionConvention dirConvention)
        {
            float ndv;
            if (noDataValue.HasValue)
                ndv = noDataValue.Value;
            else
                ndv = float.NaN;

            for (int i = 0; i < vx.Length; i++)
            {
                float x = vx[i];
                float y = vy[i];
                if (x != ndv && y != ndv)
                {
                    Segment vel = new Segment(0.0, 0.0, x, y);

                    double s = vel.Bearing;
                    s /= DEG_TO_RAD;
                    s = 360 - s;
                    if (dirConvention == DirectionConvention.FromNorth)
                        s += 90;
                    else
                        s -= 90;

                    if (s < 0)
                        s += 360;
                    if (s >= 360)
                        s -= 360;

                    dir[i] = (float)s;
                }
            }
        }

        public static void ConvertToMagDir(float vx, float vy, DirectionConvention desiredDirection,
            out float dir, out float mag)
        {
            //compute the magnitude and direction
            Segment vel = new Segment(0.0, 0.0, vx, vy);

            mag = (float)vel.Length;
            double s = vel.Bearing;
            s /= DEG_TO_RAD;
            s = 360 - s;
            if (desiredDirection == DirectionConvention.FromNorth)
                s += 90;
            else
                s -= 90;

            if (s < 0)
                s += 360;
            if (s >= 360)
                s -= 360;

            dir = (float)s;
        }


        public static void ChangeMagnitude(float[] vxArr, float[] vyArr, float[] newMagnitudes,
            float? noDataValue)
        {
            float ndv;
            if (noDataValue.HasValue)
                ndv = noDataValue.Value;
            else
                ndv = float.NaN;

            // Each callback processes the inclusive range start..end. Cells with a no-data
            // magnitude get no-data parts.
            Parallel.SmartFor(newMagnitudes.Length, (start, end) =>
            {
                for (int i = start; i <= end; i++)
                {
                    float m = newMagnitudes[i];
                    if (m == ndv)
                    {
                        vxArr[i] = ndv;
                        vyArr[i] = ndv;
                        continue;
                    }
                    // A zero magnitude zeroes the parts, and the zero-vector check below then
                    // skips the rescale. Existing zero vectors also stay zero, having no direction
                    // to scale. Example: (3,4) with m 10 gives curLength 5, scalar 2, result
                    // (6,8).
                    if (m == 0.0f)
                    {
                        vxArr[i] = 0;
                        vyArr[i] = 0;
                    }

                    float vx = vxArr[i];
                    float vy = vyArr[i];
                    if (vx == 0 && vy == 0)
                    {
                        vxArr[i] = 0;
                        vyArr[i] = 0;
                        continue;
                    }

                    float curLength = (float)Math.Sqrt(vx * vx + vy * vy);
                    float scalar = m / curLength;

                    vxArr[i] = vx * scalar;
                    vyArr[i] = vy * scalar;
                }
            }, 4000);
        }

        public static void ChangeDirection(float[] vxArr, float[] vyArr, float[] newDirections,
            DirectionConvention dc, float? noDataValue)
        {
            float ndv;
            if (noDataValue.HasValue)
                ndv = noDataValue.Value;
            else
                ndv = float.NaN;

            Parallel.SmartFor(newDirections.Length, (start, end) =>
            {
                for (int i = start; i <= end; i++)
                {
                    float d = newDirections[i];
                    if (d == ndv)
                    {
                        vxArr[i] = ndv;
                        vyArr[i] = ndv;
                        continue;
                    }

                    float vx = vxArr[i];
                    float vy = vyArr[i];
                    // A zero vector has no length to keep, so it is left as it is rather than
                    // turned.
                    if (vx == 0 && vy == 0)
                    {
                        continue;
                    }

                    // Keeps the current length and rebuilds the parts from the new direction:
                    // (0,5) with direction 90 FromNorth becomes about (5,0).
                    float mag = (float)Math.Sqrt(vx * vx + vy * vy);
                    VelocityMath.ConvertToVxVy(d, mag, dc, out vx, out vy);
                    vxArr[i] = vx;
                    vyArr[i] = vy;
                }
            }, 4000);

        }


        /// <summary>
        /// Only mag is written; cells with no-data parts keep whatever mag held.
        /// </summary>
        public static void ComputeMagnitude(float[] vx, float[] vy, float[] mag, float? noDataValue)
        {
            float ndv;
            if (noDataValue.HasValue)
                ndv = noDataValue.Value;
            else
                ndv = float.NaN;

            for (int i = 0; i < vx.Length; i++)
            {
                float x = vx[i];
                float y = vy[i];
                if (x != ndv && y != ndv)
                {
                    mag[i] = (float)Math.Sqrt(x * x + y * y);
                }
            }
        }
    }


}
