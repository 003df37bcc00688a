/*
 * Blurs and convolves 24-bit RGB bitmaps through unsafe pointer access, writing results into a
 * clone while reading neighbourhoods from the untouched source. Three Convolve overloads take a
 * 3x3 integer kernel, a float Blur or a double BlurDouble. Each places the kernel's top-left at
 * every pixel it visits and writes the centre, so a border of the clone keeps its source values.
 * ConvolveBoxSAT builds padded per-channel summed-area tables with SummedAreaTableWithBoundary,
 * then ComputeFromRGBSAT gets each box sum from four lookups and covers every pixel. The
 * BlurDouble and table paths process rows in parallel and can blend edge results back toward the
 * source.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Drawing;
using System.Drawing.Imaging;
using Utility.Extensions;
using System.Runtime.CompilerServices;

namespace Geospatial.Rendering
{
    public static partial class Convolution
    {

        /// <summary>
        /// Each channel's weighted sum is integer-divided by Factor, then Offset is added and the
        /// result clamped to 0..255. With Gaussian() on a flat area of 100 the sum is 1600, and
        /// 1600 / 16 + 0 = 100.
        /// </summary>
        public unsafe static Bitmap Convolve(Bitmap b, ConvolutionMatrix3x3 m)
        {
            // A zero Factor would divide by zero, so no bitmap is made and null is returned.
            if (m.Factor == 0)
                return null;

            // Results go to the clone while neighbourhoods are read from the source, so pixels
            // already written never feed later sums.
            Bitmap
                writeBmp = (Bitmap)b.Clone(),
                readBmp = b;

            // Both bitmaps are locked as 24-bit RGB, three bytes per pixel, and all the byte
            // arithmetic below depends on that layout.
            BitmapData writeData = writeBmp.LockBits(new Rectangle(0, 0, writeBmp.Width, writeBmp.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb);
            BitmapData readData = readBmp.LockBits(new Rectangle(0, 0, readBmp.Width, readBmp.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb);

            // stride is the byte length of one row including padding; stride2 reaches the bottom
            // row of the 3x3 window.
            int stride = writeData.Stride;
            int stride2 = stride * 2;
            IntPtr Pixel = writeData.Scan0;
            IntPtr Scan0 = readData.Scan0;

            unsafe
            {
                byte* PixelPointer = (byte*)(void*)Pixel;
                byte* readScan0 = (byte*)(void*)Scan0;

                // This is the rest of the row in bytes, the padding plus the two unvisited columns.
                // It is added after each row because the inner loop advances only 3 bytes per pixel.
                int nOffset = stride - (readBmp.Width - 2) * 3;
                // Only (Width-2) by (Height-2) windows fit inside the image, so the one-pixel
                // frame of the clone keeps its copied source values.
                int nWidth = readBmp.Width - 2;
                int nHeight = readBmp.Height - 2;

                int nPixel;

                for (int y = 0; y < nHeight; ++y)
                {
                    // readScan0 points at the window's top-left pixel; byte offsets +0, +3 and +6
                    // are its three columns and stride steps down one row.
                    for (int x = 0; x < nWidth; ++x)
                    {
                        // Blue
                        nPixel = (
                                (readScan0[2] * m.TopLeft) +
                                (readScan0[2 + 3] * m.TopMid) +
                                (readScan0[2 + 6] * m.TopRight) +

                                (readScan0[2 + stride] * m.MidLeft) +
                                (readScan0[2 + stride + 3] * m.Pixel) +
                                (readScan0[2 + stride + 6] * m.MidRight) +

                                (readScan0[2 + stride2] * m.BotLeft) +
                                (readScan0[2 + stride2 + 3] * m.BotMid) +
                                (readScan0[2 + stride2 + 6] * m.BotRight)
                            ) / m.Factor + m.Offset;


                        if (nPixel < 0) nPixel = 0;
                        if (nPixel > 255) nPixel = 255;

                        // The result lands at the window centre, one row and one pixel (3 bytes)
                        // past the top-left, hence 5 + stride for the channel at byte 2.
                        PixelPointer[5 + stride] = (byte)nPixel;


                        // Green
                        nPixel = (
                                (readScan0[1] * m.TopLeft) +
                                (readScan0[1 + 3] * m.TopMid) +
                                (readScan0[1 + 6] * m.TopRight) +

                                (readScan0[1 + stride] * m.MidLeft) +
                                (readScan0[1 + stride + 3] * m.Pixel) +
                                (readScan0[1 + stride + 6] * m.MidRight) +

                                (readScan0[1 + stride2] * m.BotLeft) +
                                (readScan0[1 + stride2 + 3] * m.BotMid) +
                                (readScan0[1 + stride2 + 6] * m.BotRight)
                            ) / m.Factor + m.Offset;


                        if (nPixel < 0) nPixel = 0;
                        if (nPixel > 255) nPixel = 255;

                        PixelPointer[4 + stride] = (byte)nPixel;


                        // Red
                        nPixel = (
                                (readScan0[0] * m.TopLeft) +
                                (readScan0[0 + 3] * m.TopMid) +
                                (readScan0[0 + 6] * m.TopRight) +

                                (readScan0[0 + stride] * m.MidLeft) +
                                (readScan0[0 + stride + 3] * m.Pixel) +
                                (readScan0[0 + stride + 6] * m.MidRight) +

                                (readScan0[0 + stride2] * m.BotLeft) +
                                (readScan0[0 + stride2 + 3] * m.BotMid) +
                                (readScan0[0 + stride2 + 6] * m.BotRight)
                            ) / m.Factor + m.Offset;

                        if (nPixel < 0) nPixel = 0;
                        if (nPixel > 255) nPixel = 255;

                        PixelPointer[3 + stride] = (byte)nPixel;

                        PixelPointer += 3;
                        readScan0 += 3;
                    }
                    // The inner loop moved 3*(Width-2) bytes; adding nOffset completes one full
                    // stride, landing on the next row's first window.
                    PixelPointer += nOffset;
                    readScan0 += nOffset;
                }
            }

            readBmp.UnlockBits(readData);
            writeBmp.UnlockBits(writeData);

            return writeBmp;
        }

        /// <summary>
        /// Each product of a source byte and weight is truncated to int before summing; the sum is
        /// then multiplied by Factor, Offset is added and the result clamped. Truncation drops
        /// small terms: with a 5x5 box (weight 0.04), a byte of 24 adds 0 because 0.96 truncates to
        /// 0.
        /// </summary>
        public unsafe static Bitmap Convolve(Bitmap b, Blur blur)
        {
            Bitmap
                writeBmp = (Bitmap)b.Clone(),
                readBmp = b;

            BitmapData writeData = writeBmp.LockBits(new Rectangle(0, 0, writeBmp.Width, writeBmp.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb);
            BitmapData readData = readBmp.LockBits(new Rectangle(0, 0, readBmp.Width, readBmp.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb);

            // The kernel side comes from Height and its centre index is size/2 rounded down, so a
            // 5x5 kernel has mid 2.
            int size = blur.Height;
            int mid = (int)Math.Floor(size / 2.0f);
            int stride = writeData.Stride;

            // offsets[i, j] is the byte distance from the window's top-left to kernel row i,
            // column j, computed once so the inner loops only add.
            int[,] offsets = new int[size, size];
            for (int i = 0; i < size; i++)
                for (int j = 0; j < size; j++)
                    offsets[i, j] = i * stride + j * 3;
            IntPtr
                Pixel = writeData.Scan0,
                Scan0 = readData.Scan0;

            unsafe
            {
                byte* PixelPointer = (byte*)(void*)Pixel;
                byte* readScan0 = (byte*)(void*)Scan0;

                int nOffset = stride - readBmp.Width * 3;
                // Only Width-size-1 windows per row and Height-size-1 rows are visited, so the
                // bands of the clone outside the written centres keep their source values.
                int nWidth = readBmp.Width - size - 1;
                int nHeight = readBmp.Height - size - 1;

                int nPixel;

                for (int y = 0; y < nHeight; ++y)
                {
                    for (int x = 0; x < nWidth; ++x)
                    {
                        // Blue
                        nPixel = 0;
                        for (int i = 0; i < size; i++)
                            for (int j = 0; j < size; j++)
                                nPixel += (int)(readScan0[2 + offsets[i, j]] * blur.Matrix[i, j]);
                        nPixel = (int)(nPixel * blur.Factor);
                        nPixel += blur.Offset;

                        if (nPixel < 0) nPixel = 0;
                        if (nPixel > 255) nPixel = 255;
                        // The sum goes to the pixel under the kernel centre, offsets[mid, mid]
                        // bytes past the window's top-left.
                        PixelPointer[2 + offsets[mid, mid]] = (byte)nPixel;

                        // Green
                        nPixel = 0;
                        for (int i = 0; i < size; i++)
                            for (int j = 0; j < size; j++)
                                nPixel += (int)(readScan0[1 + offsets[i, j]] * blur.Matrix[i, j]);
                        nPixel = (int)(nPixel * blur.Factor);
                        nPixel += blur.Offset;
                        if (nPixel < 0) nPixel = 0;
                        if (nPixel > 255) nPixel = 255;
                        PixelPointer[1 + offsets[mid, mid]] = (byte)nPixel;

                        // Red
                        nPixel = 0;
                        for (int i = 0; i < size; i++)
                            for (int j = 0; j < size; j++)
                                nPixel += (int)(readScan0[offsets[i, j]] * blur.Matrix[i, j]);
                        nPixel = (int)(nPixel * blur.Factor);
                        nPixel += blur.Offset;

                        if (nPixel < 0) nPixel = 0;
                        if (nPixel > 255) nPixel = 255;
                        PixelPointer[offsets[mid, mid]] = (byte)nPixel;

                        PixelPointer += 3;
                        readScan0 += 3;
                    }
                    // The inner loop moved 3*(Width-size-1) bytes; adding 3*size+3 and nOffset
                    // makes exactly one stride. For Width 100 and size 5 that is 282 + 18 +
                    // (stride - 300).
                    PixelPointer += 3 * size + 3;
                    readScan0 += 3 * size + 3;
                    PixelPointer += nOffset;
                    readScan0 += nOffset;
                }
            }

            readBmp.UnlockBits(readData);
            writeBmp.UnlockBits(writeData);

            return writeBmp;
        }

        /// <summary>
        /// Uses the same kernel arithmetic as the Blur overload, but accumulates in double with no
        /// per-term truncation and processes rows in parallel. When taper is above zero, results
        /// within taper windows of any edge are blended toward the source byte at the same
        /// position. The blend is complete at the outermost window and 1/taper at the innermost
        /// banded window.
        /// </summary>
        public unsafe static Bitmap Convolve(Bitmap b, BlurDouble blur, int taper = 5)
        {
            Bitmap
                writeBmp = (Bitmap)b.Clone(),
                readBmp = b;

            BitmapData writeData = writeBmp.LockBits(new Rectangle(0, 0, writeBmp.Width, writeBmp.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb);
            BitmapData readData = readBmp.LockBits(new Rectangle(0, 0, readBmp.Width, readBmp.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb);

            int size = blur.Height;
            int mid = (int)Math.Floor((float)size / 2.0);
            int stride = writeData.Stride;

            int[,] offsets = new int[size, size];
            for (int i = 0; i < size; i++)
                for (int j = 0; j < size; j++)
                    offsets[i, j] = i * stride + j * 3;
            IntPtr
                Pixel = writeData.Scan0,
                Scan0 = readData.Scan0;

            unsafe
            {
                byte* PixelPointer = (byte*)(void*)Pixel;
                byte* readScan0 = (byte*)(void*)Scan0;

                // Window counts match the Blur overload; the taper bands below are measured in
                // window coordinates x and y, not in the centre pixel's coordinates.
                int nWidth = readBmp.Width - size - 1;
                int nHeight = readBmp.Height - size - 1;

                // A taper of 0 or less turns blending off, which also keeps the factor divisions
                // below from dividing by zero.
                bool allowTaper = taper > 0;
                int lBoundTaper = taper, rBoundTaper = nWidth - taper - 1, uBoundTaper = taper, bBoundTaper = nHeight - taper - 1;

                // Each iteration computes its byte positions from y and x directly, so no pointer
                // is advanced and rows need no order between them. Every iteration writes only its
                // own window-centre bytes.
                Parallel.For(0, nHeight, y =>
                {
                    for (int x = 0; x < nWidth; ++x)
                    {
                        // rx is the byte index of the window's top-left; adding offsets[i, j]
                        // walks the kernel and adding offsets[mid, mid] reaches the centre.
                        int rx = y * stride + x * 3;
                        double nPixel = 0;

                        

                        // Blue
                        for (int i = 0; i < size; i++)
                            for (int j = 0; j < size; j++)
                                nPixel += readScan0[rx + 2 + offsets[i, j]] * blur.Matrix[i, j];
                        nPixel *= blur.Factor;
                        nPixel += blur.Offset;

                        if (nPixel < 0) nPixel = 0;
                        if (nPixel > 255) nPixel = 255;
                        int bI = rx + 2 + offsets[mid, mid];
                        PixelPointer[bI] = (byte)nPixel;

                        // Green
                        nPixel = 0;
                        for (int i = 0; i < size; i++)
                            for (int j = 0; j < size; j++)
                                nPixel += readScan0[rx + 1 + offsets[i, j]] * blur.Matrix[i, j];
                        nPixel *= blur.Factor;
                        nPixel += blur.Offset;
                        if (nPixel < 0) nPixel = 0;
                        if (nPixel > 255) nPixel = 255;
                        int gI = rx + 1 + offsets[mid, mid];
                        PixelPointer[gI] = (byte)nPixel;

                        // Red
                        nPixel = 0;
                        for (int i = 0; i < size; i++)
                            for (int j = 0; j < size; j++)
                                nPixel += readScan0[rx + offsets[i, j]] * blur.Matrix[i, j];
                        nPixel *= blur.Factor;
                        nPixel += blur.Offset;

                        if (nPixel < 0) nPixel = 0;
                        if (nPixel > 255) nPixel = 255;
                        int rI = rx + offsets[mid, mid];
                        PixelPointer[rI] = (byte)nPixel;

                        if (allowTaper)
                        {
                            if (x < lBoundTaper)
                            {
                                // The factor falls linearly from 1 at x = 0 to 1/taper at x =
                                // taper-1. With taper 5 and x 2 it is 0.6, so the pixel keeps 40%
                                // of the blur and takes 60% of the source.
                                float xTaperFactor = (float)(taper - x) / taper;
                                if (y < uBoundTaper)
                                {
                                    float yTaperFactor = (float)(taper - y) / taper;
                                    // Near a corner the two factors combine as 1-(1-fx)(1-fy), so
                                    // the closer edge dominates: fx 0.6 and fy 0.8 give 1-0.4*0.2
                                    // = 0.92.
                                    float combinedFactor = 1.0f - (1.0f - xTaperFactor) * (1.0f - yTaperFactor);
                                    float iCombinedFactor = 1.0f - combinedFactor;

                                    // The blend reads the source at the same byte index it writes,
                                    // so the comparison value is the original pixel under the
                                    // kernel centre.
                                    PixelPointer[bI] = (byte)(PixelPointer[bI] * iCombinedFactor + readScan0[bI] * combinedFactor);
                                    PixelPointer[gI] = (byte)(PixelPointer[gI] * iCombinedFactor + readScan0[gI] * combinedFactor);
                                    PixelPointer[rI] = (byte)(PixelPointer[rI] * iCombinedFactor + readScan0[rI] * combinedFactor);

                                }
                                else if (y > bBoundTaper)
                                {
                                    // Distance is counted from the last window row nHeight-1,
                                    // mirroring the top edge: y = nHeight-1 gives factor 1.
                                    float yTaperFactor = (float)(taper - (nHeight - y - 1)) / taper;
                                    float combinedFactor = 1.0f - (1.0f - xTaperFactor) * (1.0f - yTaperFactor);
                                    float iCombinedFactor = 1.0f - combinedFactor;
                                    PixelPointer[bI] = (byte)(PixelPointer[bI] * iCombinedFactor + readScan0[bI] * combinedFactor);
                                    PixelPointer[gI] = (byte)(PixelPointer[gI] * iCombinedFactor + readScan0[gI] * combinedFactor);
                                    PixelPointer[rI] = (byte)(PixelPointer[rI] * iCombinedFactor + readScan0[rI] * combinedFactor);
                                }
                                else
                                {
                                    float combinedFactor = xTaperFactor;
                                    float iCombinedFactor = 1.0f - combinedFactor;
                                    PixelPointer[bI] = (byte)(PixelPointer[bI] * iCombinedFactor + readScan0[bI] * combinedFactor);
                                    PixelPointer[gI] = (byte)(PixelPointer[gI] * iCombinedFactor + readScan0[gI] * combinedFactor);
                                    PixelPointer[rI] = (byte)(PixelPointer[rI] * iCombinedFactor + readScan0[rI] * combinedFactor);
                                }
                            }
                            else if (x > rBoundTaper)
                            {
                                // Distance is counted from the last window column nWidth-1, so x =
                                // nWidth-1 gives 1 and x = nWidth-taper gives 1/taper.
                                float xTaperFactor = (float)(taper - (nWidth - x - 1)) / taper;
                                if (y < uBoundTaper)
                                {
                                    float yTaperFactor = (float)(taper - y) / taper;
                                    float combinedFactor = 1.0f - (1.0f - xTaperFactor) * (1.0f - yTaperFactor);
                                    float iCombinedFactor = 1.0f - combinedFactor;
                                    PixelPointer[bI] = (byte)(PixelPointer[bI] * iCombinedFactor + readScan0[bI] * combinedFactor);
                                    PixelPointer[gI] = (byte)(PixelPointer[gI] * iCombinedFactor + readScan0[gI] * combinedFactor);
                                    PixelPointer[rI] = (byte)(PixelPointer[rI] * iCombinedFactor + readScan0[rI] * combinedFactor);
                                }
                                else if (y > bBoundTaper)
                                {
                                    float yTaperFactor = (float)(taper - (nHeight - y - 1)) / taper;
                                    float combinedFactor = 1.0f - (1.0f - xTaperFactor) * (1.0f - yTaperFactor);
                                    float iCombinedFactor = 1.0f - combinedFactor;
                                    PixelPointer[bI] = (byte)(PixelPointer[bI] * iCombinedFactor + readScan0[bI] * combinedFactor);
                                    PixelPointer[gI] = (byte)(PixelPointer[gI] * iCombinedFactor + readScan0[gI] * combinedFactor);
                                    PixelPointer[rI] = (byte)(PixelPointer[rI] * iCombinedFactor + readScan0[rI] * combinedFactor);
                                }
                                else
                                {
                                    float combinedFactor = xTaperFactor;
                                    float iCombinedFactor = 1.0f - combinedFactor;
                                    PixelPointer[bI] = (byte)(PixelPointer[bI] * iCombinedFactor + readScan0[bI] * combinedFactor);
                                    PixelPointer[gI] = (byte)(PixelPointer[gI] * iCombinedFactor + readScan0[gI] * combinedFactor);
                                    PixelPointer[rI] = (byte)(PixelPointer[rI] * iCombinedFactor + readScan0[rI] * combinedFactor);
                                }
                            }
                            else if (y < uBoundTaper)
                            {
                                // In the top band away from both side bands, only the vertical
                                // factor applies.
                                float Factor = (float)(taper - y) / taper;
                                float iFactor = 1.0f - Factor;
                                PixelPointer[bI] = (byte)(PixelPointer[bI] * iFactor + readScan0[bI] * Factor);
                                PixelPointer[gI] = (byte)(PixelPointer[gI] * iFactor + readScan0[gI] * Factor);
                                PixelPointer[rI] = (byte)(PixelPointer[rI] * iFactor + readScan0[rI] * Factor);
                            }
                            else if (y > bBoundTaper)
                            {
                                float Factor = (float)(taper - (nHeight - y - 1)) / taper;
                                float iFactor = 1.0f - Factor;
                                PixelPointer[bI] = (byte)(PixelPointer[bI] * iFactor + readScan0[bI] * Factor);
                                PixelPointer[gI] = (byte)(PixelPointer[gI] * iFactor + readScan0[gI] * Factor);
                                PixelPointer[rI] = (byte)(PixelPointer[rI] * iFactor + readScan0[rI] * Factor);
                            }
                        }


                    }
                });
            }

            readBmp.UnlockBits(readData);
            writeBmp.UnlockBits(writeData);

            return writeBmp;
        }

        /// <summary>
        /// Blurs with a box of side 2*radius+1 at constant cost per pixel. Each channel's box mean
        /// is multiplied by scale, offset is added, and the result is clamped. The defaults use an
        /// 11x11 box with BlurDouble.BoxBright's factor 0.3 and offset 160. Within taper pixels of
        /// the border, results are blended up to 80% toward the source.
        /// </summary>
        public unsafe static Bitmap ConvolveBoxSAT(Bitmap bmp, int radius = 5, float scale = 0.3f, int offset = 160, int taper = 5)
        {
            //  Creation of summed Area Table adapted from https://en.wikipedia.org/wiki/Summed-area_table
            //  as well as box filtering SAT optimizations

            radius = Math.Abs(radius);
            Bitmap
                writeBmp = (Bitmap)bmp.Clone();

            // After taking the absolute value, a radius of 0 is an identity box, so the plain copy
            // is returned without locking.
            if (radius == 0)
                return writeBmp;

            BitmapData writeData = writeBmp.LockBits(new Rectangle(0, 0, writeBmp.Width, writeBmp.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb);
            BitmapData readData = bmp.LockBits(new Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb);
            int sideLen = radius * 2;
            //  All in bytes
            int stride = writeData.Stride;

            IntPtr
                Pixel = writeData.Scan0,
                Scan0 = readData.Scan0;


            byte* writePtr = (byte*)(void*)Pixel;
            byte* readPtr = (byte*)(void*)Scan0;

            //  Created boundary padded SAT, with 1 pixel (or more) boundary around edge of summed readPtr
            int[,] r, g, b;
            // The tables must be complete before ComputeFromRGBSAT runs, because each output pixel
            // reads four table entries from anywhere in the box's extent.
            SummedAreaTableWithBoundary(readPtr, bmp.Width, bmp.Height, radius, stride, out r, out g, out b);
            ComputeFromRGBSAT(readPtr, writePtr, r, g, b, radius, taper, bmp.Width, bmp.Height, stride, scale, offset);
            
            bmp.UnlockBits(readData);
            writeBmp.UnlockBits(writeData);

            return writeBmp;
        }
        /// <summary>
        /// For pixel (x, y) the box covers table rows y+1..y+2r+1 and columns x+1..x+2r+1, which
        /// map to source rows y-r..y+r and columns x-r..x+r. The box is therefore centred on the
        /// pixel, and its sum is T[bot, rIdx] - T[y, rIdx] - T[bot, x] + T[y, x]. nWidth and
        /// nHeight are the full image size here, so every pixel is written.
        /// </summary>
        unsafe private static void ComputeFromRGBSAT(byte* readPtr, byte* writePtr, int[,] r, int[,] g, int[,] b, int radius, int taper, int nWidth, int nHeight, int strideBytes, float scale, int offset)
        {
            int SABLen = radius * 2;
            // area is the box's pixel count. Radius 5 gives 121, and a flat area of 100 sums to
            // 12100, giving 12100 * 0.3 / 121 + 160 = 190.
            int area = (SABLen + 1) * (SABLen + 1);
            bool allowTaper = taper > 0;
            int lBoundTaper = taper, rBoundTaper = nWidth - taper - 1, uBoundTaper = taper, bBoundTaper = nHeight - taper - 1;

            Parallel.For(0, nHeight, y =>
            {
                // rWriteIdx walks the row's output bytes, rIdx is the table column of the box's
                // right edge (x+2r+1), and rnTop is the table row of its bottom edge (y+2r+1).
                int rWriteIdx = y * strideBytes,
                    rIdx = radius * 2 + 1,
                    rnTop = y + radius * 2 + 1;

                for (int x = 0; x < nWidth; ++x)
                {
                    //  only the offset portion of our matrix
                    int yIdx = y;
                    int bot = rnTop;

                    //  Compute from the resultant dot product value and the 'scale' factor, or
                    //  area of our kernel
                    int sub = b[yIdx, x];
                    int subR = b[yIdx, rIdx];
                    int subRb = b[bot, x];
                    // The bracketed term is the exact channel sum over the box; it is multiplied
                    // by scale, divided by area, and truncated toward zero before offset is added.
                    int val = (int)((b[bot, rIdx] - subR - subRb + sub) * scale / area) + offset;
                    if (val < 0)
                        val = 0;
                    if (val > 255)
                        val = 255;

                    //  Set our write buffer
                    int writeIdx = rWriteIdx++;
                    // Bytes are written in order 0, 1, 2 from the b, g and r tables, which were
                    // filled from source bytes 0, 1 and 2, so each channel stays in place.
                    writePtr[writeIdx] = (byte)val;

                    sub = g[yIdx, x];
                    subR = g[yIdx, rIdx];
                    subRb = g[bot, x];
                    val = (int)((g[bot,rIdx] - subR - subRb + sub) * scale/area) + offset;
                    if (val < 0)
                        val = 0;
                    if (val > 255)
                        val = 255;

                    writeIdx = rWriteIdx++;
                    writePtr[writeIdx] = (byte)val;

    
                    sub = r[yIdx, x];
                    subR = r[yIdx, rIdx];
                    subRb = r[bot, x];
                    val = (int)((r[bot, rIdx] - subR - subRb + sub) * scale / area) + offset;
                    if (val < 0)
                        val = 0;
                    if (val > 255)
                        val = 255;

                    writeIdx = rWriteIdx++;
                    writePtr[writeIdx] = (byte)val;

                    // Moving one pixel right shifts the box's right table column by one; the left
                    // column is x itself.
                    rIdx++;


                    //
                    //  Create tappering to the boundaries
                    //
                    if (allowTaper)
                    {
                        // taperFactor stays 0 away from all borders, so the blend below leaves the
                        // blurred value as it is.
                        float taperFactor = 0;
                        if (x < lBoundTaper)
                        {
                            float xTaperFactor = (float)(taper - x) / taper;
                            if (y < uBoundTaper)
                            {
                                float yTaperFactor = (float)(taper - y) / taper;
                                taperFactor = 1.0f - (1.0f - xTaperFactor) * (1.0f - yTaperFactor);
                            }
                            else if (y > bBoundTaper)
                            {
                                float yTaperFactor = (float)(taper - (nHeight - y - 1)) / taper;
                                taperFactor = 1.0f - (1.0f - xTaperFactor) * (1.0f - yTaperFactor);
                            }
                            else
                            {
                                taperFactor = xTaperFactor;
                            }
                        }
                        else if (x > rBoundTaper)
                        {
                            // Distance is from the last column, so x = nWidth-1 gives factor 1 and
                            // the band spans the image's last taper pixels.
                            float xTaperFactor = (float)(taper - (nWidth - 1 - x)) / taper;
                            if (y < uBoundTaper)
                            {
                                float yTaperFactor = (float)(taper - y) / taper;
                                taperFactor = 1.0f - (1.0f - xTaperFactor) * (1.0f - yTaperFactor);
                            }
                            else if (y > bBoundTaper)
                            {
                                float yTaperFactor = (float)(taper - (nHeight - y - 1)) / taper;
                                taperFactor = 1.0f - (1.0f - xTaperFactor) * (1.0f - yTaperFactor);
                            }
                            else
                            {
                                taperFactor = xTaperFactor;
                            }
                        }
                        else if (y < uBoundTaper)
                        {
                            taperFactor = (float)(taper - y) / taper;
                        }
                        else if (y > bBoundTaper)
                        {
                            taperFactor = (float)(taper - (nHeight - y - 1)) / taper;
                        }

                        // Scaling by 0.8 keeps at least 20% of the blurred value even on the
                        // outermost pixels.
                        taperFactor *= 0.8f;
                        float invTaper = 1.0f - taperFactor;

                        // writeIdx holds the last byte written for this pixel, so writeIdx-1 and
                        // writeIdx-2 are its other two channels; readPtr at the same index gives
                        // the original bytes.
                        writePtr[writeIdx] = (byte)(writePtr[writeIdx] * invTaper + readPtr[writeIdx] * taperFactor);
                        writePtr[writeIdx - 1] = (byte)(writePtr[writeIdx - 1] * invTaper + readPtr[writeIdx - 1] * taperFactor);
                        writePtr[writeIdx - 2] = (byte)(writePtr[writeIdx - 2] * invTaper + readPtr[writeIdx - 2] * taperFactor);

                    }
                }
            });
            
        }
        /// <summary>
        /// Builds unpadded h x w tables where T[y, x] sums the channel over rows 0..y and columns
        /// 0..x inclusive. Rows are prefix-summed in parallel first. The column pass must come
        /// after because it adds completed rows downward, and Parallel.For returns only once all
        /// rows finish. Source byte 0 goes to blu and byte 2 to red.
        /// </summary>
        unsafe private static void SummedAreaTable(byte* read, int w, int h, int stride, out int[,] r, out int[,] g, out int[,] b)
        {
            int[,] red = new int[h, w];
            int[,] grn = new int[h, w];
            int[,] blu = new int[h, w];

            Parallel.For(0, h, (y) =>
            {
                int sub0 = 0, sub1 = 0, sub2 = 0;
                int idx = y * stride;
                for (int x = 0; x < w; x++ )
                {
                    sub0 += read[idx + 0];
                    sub1 += read[idx + 1];
                    sub2 += read[idx + 2];
                    blu[y, x] = sub0;
                    grn[y, x] = sub1;
                    red[y, x] = sub2;
                    idx += 3;
                }
            });
            Parallel.For(0, w, x =>
            {
                for( int y = 1; y < h; y++ ){
                    blu[y, x] += blu[y - 1, x];
                    grn[y, x] += grn[y - 1, x];
                    red[y, x] += red[y - 1, x];
                }
            });
            r = red;
            g = grn;
            b = blu;
        }
        /// <summary>
        /// Builds the same two-pass tables as SummedAreaTable, but over an image padded by
        /// repeating its edge pixels: radius+1 copies before the first row and column, and radius
        /// after the last. Table index k maps to source index k-radius-1, clamped to the image.
        /// With radius 1, a source row a, b, c becomes a, a, a, b, c, c. The extra leading copy
        /// lets the box at x = 0 subtract table column 0 and still span 2r+1 columns.
        /// </summary>
        unsafe private static void SummedAreaTableWithBoundary(byte* read, int w, int h, int radius, int stride, out int[,] r, out int[,] g, out int[,] b)
        {
            //  Create boundary padded SAT
            int topLeftBoundaryPx = radius + 1;
            int bottomRightBoundaryPx = radius;
            int extraPxWH = topLeftBoundaryPx + bottomRightBoundaryPx;
            // Each table is (h+2r+1) x (w+2r+1), just large enough for the furthest lookups, row
            // h+2r and column w+2r, from the last pixel.
            int[,] red = new int[h + extraPxWH, w + extraPxWH];
            int[,] grn = new int[h + extraPxWH, w + extraPxWH];
            int[,] blu = new int[h + extraPxWH, w + extraPxWH];

            Parallel.For(0, h + extraPxWH, (y) =>
            {
                int sub0 = 0, sub1 = 0, sub2 = 0;

                //  initial index
                int idx = (y - topLeftBoundaryPx) * stride;
                //  alwasy bound the initial index from being negative or going beyond end
                idx = idx.Bound(0, (h - 1) * stride);
                // idx is not advanced in this loop, so the row's first pixel is added radius+1
                // times.
                for (int x = 0; x < topLeftBoundaryPx; x++)
                {
                    sub0 += read[idx + 0];
                    sub1 += read[idx + 1];
                    sub2 += read[idx + 2];
                    blu[y, x] = sub0;
                    grn[y, x] = sub1;
                    red[y, x] = sub2;
                }
                // The real pixels follow, stepping 3 bytes each, so table column k holds source
                // column k-radius-1.
                for (int x = topLeftBoundaryPx; x < w + topLeftBoundaryPx; x++)
                {
                    sub0 += read[idx + 0];
                    sub1 += read[idx + 1];
                    sub2 += read[idx + 2];
                    blu[y, x] = sub0;
                    grn[y, x] = sub1;
                    red[y, x] = sub2;
                    idx += 3;
                }
                //  decrement index back to the last pixel of the row
                idx -= 3;
                // idx now stays on the row's last pixel, so that pixel is added radius more times.
                for (int x = w + topLeftBoundaryPx; x < w + extraPxWH; x++)
                {
                    sub0 += read[idx + 0];
                    sub1 += read[idx + 1];
                    sub2 += read[idx + 2];
                    blu[y, x] = sub0;
                    grn[y, x] = sub1;
                    red[y, x] = sub2;
                }
            });


            // The column pass turns row prefix sums into 2-D sums and relies on every row of the
            // first pass being finished.
            Parallel.For(0, w + extraPxWH, x =>
            {
                for (int y = 1; y < h + extraPxWH; y++)
                {
                    blu[y, x] += blu[y - 1, x];
                    grn[y, x] += grn[y - 1, x];
                    red[y, x] += red[y - 1, x];
                }
            });
            r = red;
            g = grn;
            b = blu;
        }

    }

    /// <summary>
    /// Holds a 3x3 integer kernel for the first Convolve overload. Pixel is the centre weight, and
    /// the weighted sum is divided by Factor before Offset is added. The field initialisers set
    /// Pixel and Factor to 1 and Offset to 0 before any constructor body runs.
    /// </summary>
    public class ConvolutionMatrix3x3
    {
        public int TopLeft, TopMid, TopRight, MidLeft, MidRight, BotLeft, BotMid, BotRight;
        public int Pixel = 1, Factor = 1, Offset;

        public ConvolutionMatrix3x3()
        {
            // All nine weights become 1 while Factor stays 1, so a flat area of 100 gives 900,
            // clamped to 255.
            SetAll(1);
        }
        public ConvolutionMatrix3x3(int setAll)
        {
            SetAll(setAll);
        }
        /// <summary>
        /// Arguments run row by row from top-left to bottom-right; Factor and Offset keep their
        /// defaults of 1 and 0.
        /// </summary>
        public ConvolutionMatrix3x3(int tL, int tM, int tR, int mL, int mM, int mR, int bL, int bM, int bR)
        {
            TopLeft = tL; TopMid = tM; TopRight = tR;
            MidLeft = mL; Pixel = mM; MidRight = mR;
            BotLeft = bL; BotMid = bM; BotRight = bR;
        }
        public void SetAll(int nVal)
        {
            TopLeft = TopMid = TopRight = MidLeft = Pixel = MidRight = BotLeft = BotMid = BotRight = nVal;
        }

        public static ConvolutionMatrix3x3 Gaussian()
        {
            // The weights sum to 16 and Factor 16 divides that back out, so flat areas keep their
            // value.
            return new ConvolutionMatrix3x3(1, 2, 1, 2, 4, 2, 1, 2, 1) { Factor = 16, Offset = 0 };
        }
    }
    /// <summary>
    /// Holds a 5x5 integer kernel whose fields name positions row by row, with the Way* fields in
    /// the first and last columns. Factor and Offset default to 1 and 0.
    /// </summary>
    public class ConvolutionMatrix5x5
    {
        public int WayTopLeft, TopLeft, TopMid, TopRight, WayTopRight, WayTMLeft, TMLeft, TMMid, TMRight, WayTMRight, 
            WayMidLeft, MidLeft, MidMid, MidRight, WayMidRight, WayMBLeft, MBLeft, MBMid, MBRight, WayMBRight,
            WayBotLeft, BotLeft, BotMid, BotRight, WayBotRight;
        public int Factor = 1, Offset;

        public ConvolutionMatrix5x5()
        {
            SetAll(1);
        }
        public ConvolutionMatrix5x5(int wTL, int tL, int tM, int tR, int wTR,
            int wTML, int tmL, int tmM, int tmR, int wTMR,
            int wML, int mL, int mM, int mR, int wMR,
            int wMBL, int mbL, int mbM, int mbR, int wmbR,
            int wBL, int bL, int bM, int bR, int wBR)
        {
            WayTopLeft = wTL; TopLeft = tL; TopMid = tM; TopRight = tR; WayTopRight = wTR;
            WayTMLeft = wTML; TMLeft = tmL; TMMid = tmM; TMRight = tmR; WayTMRight = wTMR;
            WayMidLeft = wML; MidLeft = mL; MidMid = mM; MidRight = mR; WayMidRight = wMR;
            WayMBLeft = wMBL; MBLeft = mbL; MBMid = mbM; MBRight = mbR; WayMBRight = wmbR;
            WayBotLeft = wBL; BotLeft = bL; BotMid = bM; BotRight = bR; WayBotRight = wBR;
        }

        public void SetAll(int nVal)
        {
            WayTopLeft = TopLeft = TopMid = TopRight = WayTopRight = WayTMLeft = TMLeft = TMMid = TMRight = WayTMRight =
            WayMidLeft = MidLeft = MidMid = MidRight = WayMidRight = WayMBLeft = MBLeft = MBMid = MBRight = WayMBRight =
            WayBotLeft = BotLeft = BotMid = BotRight = WayBotRight = nVal;
        }

        /// <summary>
        /// The weights sum to 273, and Factor keeps its default of 1.
        /// </summary>
        public static ConvolutionMatrix5x5 Gaussian()
        {
            return new ConvolutionMatrix5x5(
                1, 4, 7, 4, 1,
                4, 16, 26, 16, 4,
                7, 26, 41, 26, 7,
                4, 16, 26, 16, 4,
                1, 4, 7, 4, 1);
        }
    }

}
