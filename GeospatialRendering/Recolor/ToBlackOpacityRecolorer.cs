/*
 * Turns colors into a black overlay whose opacity grows as the source gets darker, so dark input
 * covers what lies beneath and light input lets it show through. Both methods write black pixels,
 * RGB all zero, with alpha equal to 255 minus the source brightness. A result at full alpha is
 * replaced by 0, which is fully transparent.
 */
using System;

namespace Geospatial.Rendering.Recolor
{
    public class ToBlackOpacityRecolorer : IRecolorer
    {
        public void RecolorARGB(Memory<int> input, Memory<int> output)
        {
            // Input and output must have the same length, or an ArgumentException is thrown before
            // anything is written.
            if (input.Length != output.Length)
                throw new ArgumentException();
            var inSp = input.Span;
            var outSp = output.Span;
            
            for (int idx = 0; idx < input.Length; idx++)
            {
                var before = inSp[idx];
                byte r = (byte)((before >> 16) & 0xff);
                byte g = (byte)((before >> 8) & 0xff);
                byte b = (byte)((before >> 0) & 0xff);
                // The weighted sum is truncated when converted to int. For pure red (255, 0, 0),
                // 76.5 becomes 76, alpha is 179 and the output is 0xB3000000.
                double lum = 0.3 * r + 0.59 * g + 0.11 * b;
                int aFinal = 255 - (int)lum;
                int range = 0;
                int color = ((aFinal << 24) | (range << 16) | (range << 8) | (range << 0));
                if (aFinal == 255)
                    color = 0; // if it's 100% black don't bother drawing it
                outSp[idx] = color;
            }
        }

        /// <summary>
        /// Here each input byte is already a brightness, so 200 gives alpha 55, and 0 gives alpha
        /// 255, which is then written as 0.
        /// </summary>
        public void RecolorBrightness(Memory<byte> input, Memory<int> output)
        {
            if (input.Length != output.Length)
                throw new ArgumentException();
            var inSp = input.Span;
            var outSp = output.Span;

            for (int idx = 0; idx < input.Length; idx++)
            {
                byte a = inSp[idx];
                byte aFinal = (byte)(255 - a);
                int range = 0;
                int color = ((aFinal << 24) | (range << 16) | (range << 8) | (range << 0));
                if(aFinal == 255)
                    color = 0; // if it's 100% black don't bother drawing it
                outSp[idx] = color;
            }
        }
    }
}
