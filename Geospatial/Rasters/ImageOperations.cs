/*
 * Converts and alpha-composites 32-bit pixel buffers, each int holding alpha in its high byte and
 * blue in its low byte. CopyAndPremultiply writes premultiplied copies, while the merge methods
 * blend a source buffer, or separate red, green, blue (and alpha) byte planes, over an int buffer
 * and overwrite that buffer in place, pixel by pixel. The float versions apply the
 * non-premultiplied over formula per channel and truncate back to bytes; the integer versions use
 * 8-bit fixed-point weights, so the bytes can differ slightly. The pointer methods read each int
 * as four bytes, so channel positions rely on little-endian layout. Every merge throws
 * ArgumentException on a null or length mismatch before touching any pixel.
 */
using System;

namespace Geospatial.Rasters
{
    public static class ImageOperations
    {
        /// <summary>
        /// Uses the integer blend, not the float one, so results can differ from the float
        /// overloads by rounding.
        /// </summary>
        /// <summary>
        /// Copies ARGB pixels (alpha in the high byte) from source to destination with red, green
        /// and blue multiplied by alpha / 255, rounded, as a premultiplied BGRA image wants them.
        /// </summary>
        public static void CopyAndPremultiply(Span<int> source, Span<int> destination)
        {
            // Destination may be longer than source; cells past source.Length are left untouched,
            // and an empty source writes nothing.
            if (destination.Length < source.Length)
                throw new ArgumentException("Destination is smaller than source.");

            for (int i = 0; i < source.Length; i++)
            {
                uint px = (uint)source[i];
                uint a = px >> 24;
                // Opaque pixels are copied unchanged. At alpha 0 every channel becomes 127 / 255 =
                // 0.
                if (a == 255)
                {
                    destination[i] = (int)px;
                    continue;
                }
                // Adding 127 before the integer divide by 255 rounds to nearest: red 200 at alpha
                // 128 gives (25600 + 127) / 255 = 100, matching 100.39 rounded. The largest sum,
                // 255 * 254 + 127, fits easily in uint.
                uint r = ((px >> 16) & 0xFF) * a + 127;
                uint g = ((px >> 8) & 0xFF) * a + 127;
                uint b = (px & 0xFF) * a + 127;
                destination[i] = (int)((a << 24) | ((r / 255) << 16) | ((g / 255) << 8) | (b / 255));
            }
        }

        /// <summary>
        /// Routes to the fixed-point blend.
        /// </summary>
        public static void MergeColorBuffers(int[] bufA, int[] bufBInOut)
        {
            MergeColorBuffers_IntegerSpace(bufA, bufBInOut);
        }

        public static unsafe void MergeColorBuffers_FloatSpace(int[] bufA, int[] bufBInOut)
        {
            if(bufA == null || bufBInOut == null || bufA.Length != bufBInOut.Length)
            {
                throw new ArgumentException("Buffers don't match");
            }

            // The loop walks bytes, four per pixel.
            int len = bufA.Length * 4;
            // fixed pins both arrays so the garbage collector can't move them while raw pointers
            // walk them.
            fixed(int* ptrAi = bufA, ptrBi = bufBInOut)
            {
                byte* ptrA = (byte*)ptrAi, ptrB = (byte*)ptrBi;

                for(int i = 0; i < len; i += 4)
                {
                    byte ar, ag, ab, aa, br, bg, bb, ba;

                    // On little-endian, byte 0 is blue, 1 green, 2 red and 3 alpha. The byte
                    // variable names say otherwise, but the float assignments below swap them
                    // back, so fr really holds red and fb blue.
                    ar = ptrA[i];
                    ag = ptrA[i + 1];
                    ab = ptrA[i + 2];
                    aa = ptrA[i + 3];

                    br = ptrB[i];
                    bg = ptrB[i + 1];
                    bb = ptrB[i + 2];
                    ba = ptrB[i + 3];

                    float fa, fr, fg, fb, fba, fbr, fbg, fbb;

                    fa = aa / 255F;
                    fr = ab / 255F;
                    fg = ag / 255F;
                    fb = ar / 255F;
                    fba = ba / 255F;
                    fbr = bb / 255F;
                    fbg = bg / 255F;
                    fbb = br / 255F;

                    float fOut_a, fOut_r, fOut_g, fOut_b;

                    // Non-premultiplied over operator with A on top of B. Example: A alpha 128 and
                    // B alpha 255 give fOut_a = 1 and each channel about 0.502 of A plus 0.498 of
                    // B.
                    fOut_a = 1 - (1 - fa) * (1 - fba);
                    fOut_r = fr * fa / fOut_a + fbr * fba * (1 - fa) / fOut_a;
                    fOut_g = fg * fa / fOut_a + fbg * fba * (1 - fa) / fOut_a;
                    fOut_b = fb * fa / fOut_a + fbb * fba * (1 - fa) / fOut_a;

                    // The byte casts truncate rather than round.
                    ptrB[i] = (byte)(fOut_b * 255);
                    ptrB[i + 1] = (byte)(fOut_g * 255);
                    ptrB[i + 2] = (byte)(fOut_r * 255);
                    ptrB[i + 3] = (byte)(fOut_a * 255);
                }
            }
        }

        public static unsafe void MergeColorBuffers_IntegerSpace(int[] bufA, int[] bufBInOut)
        {
            if (bufA == null || bufBInOut == null || bufA.Length != bufBInOut.Length)
            {
                throw new ArgumentException("Buffers don't match");
            }

            int len = bufA.Length * 4;
            fixed (int* ptrAi = bufA, ptrBi = bufBInOut)
            {
                byte* ptrA = (byte*)ptrAi, ptrB = (byte*)ptrBi;

                for (int i = 0; i < len; i += 4)
                {
                    int ia, iba, ib, ibb;

                    // Adding 1 maps alpha 0..255 to weight 1..256, so ia + iba is always 256 and
                    // >> 8 divides exactly. A alpha 255 gives ia 256, iba 0 and A's channel
                    // unchanged. A channel sum never exceeds 255 * 256, so it fits a byte after
                    // the shift. B's alpha does not enter the colour weights.
                    ia = ptrA[i + 3] + 1;
                    iba = 256 - ia;
                    // ib serves only to derive ibb.
                    ib = ptrB[i + 3] + 1;
                    ibb = 256 - ib;
                    // Output alpha in 16-bit fixed point. A alpha 128 and B alpha 64 give 65535 -
                    // 127 * 191 = 41278, and >> 8 gives 161, where the float version gives 159.
                    int oa = 65535 - iba * ibb;
                    ptrB[i] = (byte)((ia * ptrA[i] + iba * ptrB[i]) >> 8);
                    ptrB[i + 1] = (byte)((ia * ptrA[i + 1] + iba * ptrB[i + 1]) >> 8);
                    ptrB[i + 2] = (byte)((ia * ptrA[i + 2] + iba * ptrB[i + 2]) >> 8);
                    ptrB[i + 3] = (byte)(oa >> 8);
                }
            }
        }

        public static unsafe void MergeColorBuffers_IntegerSpace_2(int[] bufA, int[] bufBInOut)
        {
            if (bufA == null || bufBInOut == null || bufA.Length != bufBInOut.Length)
            {
                throw new ArgumentException("Buffers don't match");
            }

            int len = bufA.Length;
            fixed (int* ptrAi = bufA, ptrBi = bufBInOut)
            {
                uint* ptrA = (uint*)ptrAi, ptrB = (uint*)ptrBi;

                for (int i = 0; i < len; i++)
                {
                    uint a, b;
                    a = ptrA[i];
                    b = ptrB[i];

                    // The weights come from B's alpha: B's pixel gets alpha and A's gets 255 -
                    // alpha.
                    uint alpha = (b & 0xff000000) >> 24;
                    uint invAlpha = (255 - alpha);

                    // The masks are int literals, so combining them with uint promotes to long,
                    // and the alpha-byte products, up to 255 * 255 shifted 24 bits, don't overflow
                    // 32 bits. Bytes 3 and 1 are weighted in one multiply per side. Each weighted
                    // sum stays below 65536, so after >> 8 the high byte of each sum lands back in
                    // bytes 3 and 1, which the final mask keeps.
                    uint computedLowBytes = (uint)((invAlpha * (a & ~0x00FF00FF) + alpha * (b & ~0x00FF00FF)) >> 8);
                    // Only bytes 2 and 0 of this sum survive the final mask.
                    uint computedHighBytes = (invAlpha * ((a & 0xFF00FF) >> 8) + alpha * (0x1000000 | (b & 0xFF0000) >> 8));

                    ptrB[i] = (uint)((computedLowBytes & ~0x00FF00FF) | (computedHighBytes & 0x00FF00FF));
                }
            }
        }

        /// <summary>
        /// With aa fixed at 255, fa is 1, so fOut_a is 1 and each output channel reduces to the
        /// plane's value. The existing pixels in clrBufInOut are in effect replaced by opaque plane
        /// colours.
        /// </summary>
        public static unsafe void MergeColorBuffers(byte[] bufR, byte[] bufG, byte[] bufB, int[] clrBufInOut)
        {
            if(bufR == null || bufG == null || bufB == null || clrBufInOut == null || bufR.Length != bufG.Length || bufR.Length != bufB.Length || bufR.Length != clrBufInOut.Length)
            {
                throw new ArgumentException("Buffers don't match");
            }

            int len = clrBufInOut.Length * 4;
            // Here ptrB is the blue plane, not the second buffer of the other overloads. The
            // planes hold one byte per pixel and are indexed by i / 4.
            fixed(byte* ptrR = bufR, ptrG = bufG, ptrB = bufB)
            {
                fixed(int* ptrAi = clrBufInOut)
                {
                    byte* ptrA = (byte*)ptrAi;

                    for(int i = 0; i < len; i += 4)
                    {
                        byte ar, ag, ab, aa, br, bg, bb, ba;

                        // Blue goes into the variable named ar and then into fb, so the blue plane
                        // ends up in byte 0.
                        ar = ptrB[i / 4];
                        ag = ptrG[i / 4];
                        ab = ptrR[i / 4];
                        aa = 255;

                        br = ptrA[i];
                        bg = ptrA[i + 1];
                        bb = ptrA[i + 2];
                        ba = ptrA[i + 3];

                        float fa, fr, fg, fb, fba, fbr, fbg, fbb;
                        fa = aa / 255F;
                        fr = ab / 255F;
                        fg = ag / 255F;
                        fb = ar / 255F;
                        fba = ba / 255F;
                        fbr = bb / 255F;
                        fbg = bg / 255F;
                        fbb = br / 255F;

                        float fOut_a, fOut_r, fOut_g, fOut_b;

                        fOut_a = 1 - (1 - fa) * (1 - fba);
                        fOut_r = fr * fa / fOut_a + fbr * fba * (1 - fa) / fOut_a;
                        fOut_g = fg * fa / fOut_a + fbg * fba * (1 - fa) / fOut_a;
                        fOut_b = fb * fa / fOut_a + fbb * fba * (1 - fa) / fOut_a;

                        ptrA[i] = (byte)(fOut_b * 255);
                        ptrA[i + 1] = (byte)(fOut_g * 255);
                        ptrA[i + 2] = (byte)(fOut_r * 255);
                        ptrA[i + 3] = (byte)(fOut_a * 255);
                    }
                }
            }
        }

        /// <summary>
        /// Same as the overload above, but with per-pixel alpha from bufAlpha, giving the full over
        /// blend onto clrBufInOut.
        /// </summary>
        public static unsafe void MergeColorBuffers(byte[] bufR, byte[] bufG, byte[] bufB, byte[] bufAlpha, int[] clrBufInOut)
        {
            if (bufR == null || bufG == null || bufB == null || bufAlpha == null || clrBufInOut == null || bufR.Length != bufG.Length || bufR.Length != bufB.Length || bufR.Length != bufAlpha.Length || bufR.Length != clrBufInOut.Length)
            {
                throw new ArgumentException("Buffers don't match");
            }

            int len = clrBufInOut.Length * 4;
            fixed (byte* ptrR = bufR, ptrG = bufG, ptrB = bufB, ptrAlpha = bufAlpha)
            {
                fixed (int* ptrAi = clrBufInOut)
                {
                    byte* ptrA = (byte*)ptrAi;

                    for (int i = 0; i < len; i += 4)
                    {
                        byte ar, ag, ab, aa, br, bg, bb, ba;

                        ar = ptrB[i / 4];
                        ag = ptrG[i / 4];
                        ab = ptrR[i / 4];
                        // An alpha of 0 here makes fOut_a equal B's alpha. For a nonzero B alpha,
                        // the channels then reduce to B's own values, up to float truncation.
                        aa = ptrAlpha[i / 4];

                        br = ptrA[i];
                        bg = ptrA[i + 1];
                        bb = ptrA[i + 2];
                        ba = ptrA[i + 3];

                        float fa, fr, fg, fb, fba, fbr, fbg, fbb;
                        fa = aa / 255F;
                        fr = ab / 255F;
                        fg = ag / 255F;
                        fb = ar / 255F;
                        fba = ba / 255F;
                        fbr = bb / 255F;
                        fbg = bg / 255F;
                        fbb = br / 255F;

                        float fOut_a, fOut_r, fOut_g, fOut_b;

                        fOut_a = 1 - (1 - fa) * (1 - fba);
                        fOut_r = fr * fa / fOut_a + fbr * fba * (1 - fa) / fOut_a;
                        fOut_g = fg * fa / fOut_a + fbg * fba * (1 - fa) / fOut_a;
                        fOut_b = fb * fa / fOut_a + fbb * fba * (1 - fa) / fOut_a;

                        ptrA[i] = (byte)(fOut_b * 255);
                        ptrA[i + 1] = (byte)(fOut_g * 255);
                        ptrA[i + 2] = (byte)(fOut_r * 255);
                        ptrA[i + 3] = (byte)(fOut_a * 255);
                    }
                }
            }
        }
    }
}
