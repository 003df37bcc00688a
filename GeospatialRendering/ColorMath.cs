/*
 * Converts colors between RGB and HSL and desaturates them, using float channels on a 0 to 1
 * scale. HSLtoRGB gets two values p and q from saturation and lightness through ComputePQ. It then
 * samples PQTtoRGB at the hue plus a third, zero and minus a third of a turn to get red, green and
 * blue. PQHtoRGB does the same when p and q are already known. RGBtoHSL goes the other way and
 * gives hue as a fraction of a turn, the range HSLtoRGB reads.
 */
using System;
using System.Drawing;
using System.Runtime.CompilerServices;

namespace Geospatial.Rendering
{
    public static class ColorMath
    {
        public static Color HSLtoRGB(float h, float s, float l)
        {
            float r, g, b;

            if (s == 0)
            {
                r = g = b = l; // achromatic
            }
            else
            {
                float p, q;
                ComputePQ(s, l, out p, out q);
                // Example: h = 0, s = 1, l = 0.5 gives q = 1 and p = 0. Red samples t = 1/3 and
                // gets q = 1. Green samples t = 0 and gets p = 0. Blue's -1/3 wraps to 2/3 and
                // gets p = 0, so the result is pure red.
                r = PQTtoRGB(p, q, h + 1f / 3f);
                g = PQTtoRGB(p, q, h);
                b = PQTtoRGB(p, q, h - 1f / 3f);
            }

            return Color.FromArgb(
                                  (int) (r * 255),
                                  (int) (g * 255),
                                  (int) (b * 255));
        }

        public static Color PQHtoRGB(float p, float q, float h)
        {
            float r, g, b;
            r = PQTtoRGB(p, q, h + 1f / 3f);
            g = PQTtoRGB(p, q, h);
            b = PQTtoRGB(p, q, h - 1f / 3f);

            return Color.FromArgb(
                                  (int) (r * 255),
                                  (int) (g * 255),
                                  (int) (b * 255));
        }

        public static float PQTtoRGB(float p, float q, float t)
        {
            if (t < 0)
            {
                t += 1;
            }

            if (t > 1)
            {
                t -= 1;
            }

            // The channel rises from p to q over the first sixth of the turn, stays at q up to one
            // half, falls back to p by two thirds, and is p after that.
            if (t < 1f / 6f)
            {
                return p + (q - p) * 6 * t;
            }

            if (t < 1f / 2f)
            {
                return q;
            }

            if (t < 2f / 3f)
            {
                return p + (q - p) * (2f / 3f - t) * 6;
            }

            return p;
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static void ComputePQ(float s, float l, out float p, out float q)
        {
            q = l < 0.5 ? l * (1 + s) : l + s - l * s;
            p = 2 * l - q;
        }

        public static void RGBtoHSL(byte r, byte g, byte b, out float h, out float s, out float l)
        {
            float rn = r / 255f;
            float gn = g / 255f;
            float bn = b / 255f;

            float max = Math.Max(bn, Math.Max(rn, gn));
            float min = Math.Min(bn, Math.Min(rn, gn));

            float c = max - min;
            if (c == 0)
            {
                h = 0;
            }
            else if (max == rn)
            {
                // C# % keeps the sign of the dividend, so a negative result stays negative and the
                // +360 below moves it into range. Magenta (255, 0, 255) gives -1, then -60
                // degrees, then 300, then 0.833.
                h = (gn - bn) / c % 6;
            }
            else if (max == gn)
            {
                h = (bn - rn) / c + 2;
            }
            else
            {
                h = (rn - gn) / c + 4;
            }

            h = (float) Math.Round(h * 60);

            if (h < 0.0)
            {
                h = h + 360;
            }

            h = h / 360;

            l = (max + min) / 2f;

            if (c == 0)
            {
                s = 0f;
            }
            else
            {
                s = c / (1 - Math.Abs(2 * l - 1));
            }
        }

        public static Color DesaturateColor(Color clr, float ratio)
        {
            float r = clr.R / 255f;
            float g = clr.G / 255f;
            float b = clr.B / 255f;

            // A ratio of 1 leaves the color unchanged and 0 turns it fully into its weighted gray.
            float p = 1 - ratio;

            float gray = 0.3f * r + 0.6f * g + 0.1f * b;

            float r1 = r + p * (gray - r);
            float g1 = g + p * (gray - g);
            float b1 = b + p * (gray - b);

            var res = Color.FromArgb(
                                     (byte) (r1 * 255),
                                     (byte) (g1 * 255),
                                     (byte) (b1 * 255));

            return res;
        }
    }
}
