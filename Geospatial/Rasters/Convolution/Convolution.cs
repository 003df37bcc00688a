/*
 * Computes moving-window mean rasters from summed-area tables. The SummedAreaTable overloads build
 * a table in two parallel passes: running totals along each row, then down each column. The padded
 * overloads surround the image with copies of its edge pixels, so every window of the given radius
 * stays inside the table. ComputeFromSAT reads four table corners per pixel to get the window
 * total in constant time. It divides by the window area or by the window's count of valid cells,
 * applies scale and offset, and can blend pixels near the border back toward the source. A table
 * must be built with the same radius and raster size as the ComputeFromSAT call that reads it. The
 * NoData variants pair with each other through the -9999 marker.
 */
using System.Threading.Tasks;
using Utility.Extensions;

namespace Geospatial.Rasters.Convolution
{
    public static class Convolution
    {
        /// <summary>
        /// Use the summed area table to compute the scaled mean of the data within the given radius of each pixel, plus the offset.
        /// When taper is set, pixels near the edges are blended with the original data.
        /// </summary>
        private static unsafe void ComputeFromSAT(float* readPtr, float* writePtr, double[,] sat, int radius, int taper, int nWidth, int nHeight, float scale, int offset)
        {
            // A full window is (2r+1) squared cells, so radius 2 gives 25. Padding makes every
            // window full, so no per-pixel count is needed.
            int sideArea = radius * 2;
            int area = (sideArea + 1) * (sideArea + 1);
            bool allowTaper = taper > 0;
            // The taper bands are the first and last taper columns and rows. Pixels inside these
            // bounds keep the pure mean.
            int lBoundTaper = taper;
            int rBoundTaper = nWidth - taper - 1;
            int uBoundTaper = taper;
            int bBoundTaper = nHeight - taper - 1;

            int strideBytes = nWidth;
            Parallel.For(0, nHeight, y =>
            {
                // Rows run in parallel, and each writes only its own output row. Input and output
                // both use nWidth floats per row.
                long read = y * strideBytes;
                // Padded table row or column p holds image row or column p - radius - 1. The
                // window rows y - radius to y + radius therefore sit at table rows y + 1 to y + 2r
                // + 1. The exclusive corner is (y, x) and the inclusive corner is (y + 2r + 1, x +
                // 2r + 1); sX and sY track the inclusive corner as x advances.
                int sX = radius * 2 + 1;
                int sY = y + radius * 2 + 1;

                for (uint x = 0; x < nWidth; x++)
                {
                    double nw = sat[y, x];
                    double ne = sat[y, sX];
                    double sw = sat[sY, x];
                    double se = sat[sY, sX];
                    // Inclusion-exclusion gives the window total. Example with radius 1 at pixel
                    // (0,0): the corners sat[0,0], sat[0,3], sat[3,0] and sat[3,3] cover table
                    // rows and columns 1 to 3. Those are image rows and columns -1 to 1, where -1
                    // is a copy of the first row and column. The total is divided by 9, multiplied
                    // by scale and shifted by offset.
                    float fResult = (float)(((se - ne - sw + nw) * scale / area) + offset);
                    writePtr[read] = fResult;

                    if (allowTaper)
                    {
                        float percTaper = 0f;
                        if (x < lBoundTaper)
                        {
                            // The weight grows linearly toward the edge: with taper 4, x = 0 gives
                            // 1 and x = 3 gives 0.25.
                            float perX = (taper - x) / ((float)taper);
                            if (y < uBoundTaper)
                            {
                                float perY = (taper - y) / ((float)taper);
                                // Corners combine both edge weights as 1 - (1 - perX)(1 - perY),
                                // so the result is at least as strong as either weight alone; 0.5
                                // and 0.5 give 0.75.
                                percTaper = 1f - ((1f - perX) * (1f - perY));
                            }
                            else if (y > bBoundTaper)
                            {
                                float perY = (taper - ((nHeight - y) - 1)) / ((float)taper);
                                percTaper = 1f - ((1f - perX) * (1f - perY));
                            }
                            else
                            {
                                percTaper = perX;
                            }
                        }
                        else if (x > rBoundTaper)
                        {
                            // Distance from the right edge is (nWidth - 1) - x, so the last column
                            // gets weight 1.
                            float perX = (taper - ((nWidth - 1) - x)) / ((float)taper);
                            if (y < uBoundTaper)
                            {
                                float perY = (taper - y) / ((float)taper);
                                percTaper = 1f - ((1f - perX) * (1f - perY));
                            }
                            else if (y > bBoundTaper)
                            {
                                float perY = (taper - ((nHeight - y) - 1)) / ((float)taper);
                                percTaper = 1f - ((1f - perX) * (1f - perY));
                            }
                            else
                            {
                                percTaper = perX;
                            }
                        }
                        else if (y < uBoundTaper)
                        {
                            percTaper = (taper - y) / ((float)taper);
                        }
                        else if (y > bBoundTaper)
                        {
                            percTaper = (taper - ((nHeight - y) - 1)) / ((float)taper);
                        }

                        // Caps the source share at 80%, so even an edge pixel keeps a fifth of the
                        // filtered mean. The corner example above becomes 0.6 source.
                        percTaper *= 0.8f;
                        float percRead = 1f - percTaper;

                        // Blends with the unfiltered input at the same index.
                        writePtr[read] = writePtr[read] * percRead + readPtr[read] * percTaper;
                    }
                    read++;
                    sX++;
                }
            });
        }

        /// <summary>
        /// Variant for rasters that contain -9999 NoData. sat and invalidDataCount must both come
        /// from the SummedAreaTable overload that fills the count table, built with the same
        /// radius, so they share the padded layout described above.
        /// </summary>
        private static unsafe void ComputeFromSAT(float* baseDataPtr, float* outDataPtr, double[,] sat, int[,] invalidDataCount, int radius, int taper, int nWidth, int nHeight, float scale, int offset)
        {
            int sideArea = radius * 2;
            int area = (sideArea + 1) * (sideArea + 1);
            bool allowTaper = taper > 0;
            int lBoundTaper = taper;
            int rBoundTaper = nWidth - taper - 1;
            int uBoundTaper = taper;
            int bBoundTaper = nHeight - taper - 1;

            int strideBytes = nWidth;
            Parallel.For(0, nHeight, y =>
            {
                long read = y * strideBytes;
                long write = read;
                int sX = radius * 2 + 1;
                int sY = y + radius * 2 + 1;

                for (uint x = 0; x < nWidth; x++)
                {
                    // NoData pixels stay NoData and skip both the mean and the taper. Valid pixels
                    // still average over windows that include NoData neighbours, leaving those
                    // neighbours out.
                    if (baseDataPtr[read] == -9999)
                    {
                        outDataPtr[write] = -9999;
                    }
                    else
                    {
                        double nw = sat[y, x];
                        double ne = sat[y, sX];
                        double sw = sat[sY, x];
                        double se = sat[sY, sX];
                        int invalidNW = invalidDataCount[y, x];
                        int invalidNE = invalidDataCount[y, sX];
                        int invalidSW = invalidDataCount[sY, x];
                        int invalidSE = invalidDataCount[sY, sX];
                        // Applying the same four-corner rule to the count table gives the number
                        // of NoData cells in the window; those cells added nothing to the sum.
                        int nInvalid = invalidSE - invalidNE - invalidSW + invalidNW;

                        float fResult;
                        // Averages over valid cells only: radius 1 with 2 NoData cells divides by
                        // 7 instead of 9.
                        int calcArea = area - nInvalid;
                        // Guards the division when every cell in the window is NoData, in which
                        // case the result is 0.
                        if (calcArea == 0)
                        {
                            fResult = 0;
                        }
                        else
                        {
                            fResult = (float)(((se - ne - sw + nw) * scale / calcArea) + offset);
                        }
                        outDataPtr[write] = fResult;

                        if (allowTaper)
                        {
                            float percTaper = 0f;
                            if (x < lBoundTaper)
                            {
                                float perX = (taper - x) / ((float)taper);
                                if (y < uBoundTaper)
                                {
                                    float perY = (taper - y) / ((float)taper);
                                    percTaper = 1f - ((1f - perX) * (1f - perY));
                                }
                                else if (y > bBoundTaper)
                                {
                                    float perY = (taper - ((nHeight - y) - 1)) / ((float)taper);
                                    percTaper = 1f - ((1f - perX) * (1f - perY));
                                }
                                else
                                {
                                    percTaper = perX;
                                }
                            }
                            else if (x > rBoundTaper)
                            {
                                float perX = (taper - ((nWidth - 1) - x)) / ((float)taper);
                                if (y < uBoundTaper)
                                {
                                    float perY = (taper - y) / ((float)taper);
                                    percTaper = 1f - ((1f - perX) * (1f - perY));
                                }
                                else if (y > bBoundTaper)
                                {
                                    float perY = (taper - ((nHeight - y) - 1)) / ((float)taper);
                                    percTaper = 1f - ((1f - perX) * (1f - perY));
                                }
                                else
                                {
                                    percTaper = perX;
                                }
                            }
                            else if (y < uBoundTaper)
                            {
                                percTaper = (taper - y) / ((float)taper);
                            }
                            else if (y > bBoundTaper)
                            {
                                percTaper = (taper - ((nHeight - y) - 1)) / ((float)taper);
                            }

                            percTaper *= 0.8f;
                            float percRead = 1f - percTaper;

                            // The blend reads the base pixel at the same index; read and write
                            // always advance together here.
                            outDataPtr[write] = outDataPtr[write] * percRead + baseDataPtr[write] * percTaper;
                        }
                    }
                    read++;
                    write++;
                    sX++;
                }
            });
        }

        /// <summary>
        /// Compute a summed area table, where the return value is the running total of all pixel components above and to the left of each pixel.
        /// This version is appropriate for 24-bit color (BGR) image data.
        /// </summary>
        private static unsafe void SummedAreaTable(byte* read, int w, int h, int stride, out int[,] r, out int[,] g, out int[,] b)
        {
            // Builds per-channel totals for 3-byte pixels stored in B, G, R order. stride is the
            // row length in bytes and may exceed 3 * w. There is no padding, and each cell
            // includes its own pixel, so S[y, x] sums rows 0 to y and columns 0 to x. The int
            // totals reach 255 * w * h per channel, which fits only while w * h stays below about
            // 8.4 million pixels.
            int[,] red = new int[h, w];
            int[,] grn = new int[h, w];
            int[,] blu = new int[h, w];

            // First pass: a running sum along each row, with rows processed in parallel.
            Parallel.For(0, h, y =>
            {
                int currR = 0, currG = 0, currB = 0;
                long index = y * stride;
                for (int x = 0; x < w; x++)
                {
                    currB += read[index];
                    currG += read[index + 1];
                    currR += read[index + 2];
                    blu[y, x] = currB;
                    grn[y, x] = currG;
                    red[y, x] = currR;
                    index += 3;
                }
            });
            // Second pass: adds each cell to the one below it, with columns in parallel. It must
            // run after the row pass, and Parallel.For finishes all rows before returning.
            Parallel.For(0, w, x =>
            {
                for (int y = 1; y < h; y++)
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

        private static unsafe void SummedAreaTableWithBoundary(byte* read, int w, int h, int radius, int stride, out int[,] r, out int[,] g, out int[,] b)
        {
            // Uses the same padded layout as the float tables: radius + 1 copies of the first
            // column and row before the image and radius copies of the last after. Each channel
            // table is (h + 2r + 1) by (w + 2r + 1).
            int topLeftBoundaryPx = radius + 1;
            int bottomRightBoundaryPx = radius;
            int extraPxWH = topLeftBoundaryPx + bottomRightBoundaryPx;

            int[,] red = new int[h + extraPxWH, w + extraPxWH];
            int[,] grn = new int[h + extraPxWH, w + extraPxWH];
            int[,] blu = new int[h + extraPxWH, w + extraPxWH];

            Parallel.For(0, h + extraPxWH, y =>
            {
                int currR = 0, currG = 0, currB = 0;
                // Padded row y reads image row y - radius - 1. Bound is given the first and last row
                // starts as limits.
                int index = (y - topLeftBoundaryPx) * stride;
                index = index.Bound(0, (h - 1) * stride);
                // Left padding repeats the row's first pixel without advancing index.
                for (int x = 0; x < topLeftBoundaryPx; x++)
                {
                    currB += read[index];
                    currG += read[index + 1];
                    currR += read[index + 2];
                    blu[y, x] = currB;
                    grn[y, x] = currG;
                    red[y, x] = currR;
                }
                for (int x = topLeftBoundaryPx; x < w + topLeftBoundaryPx; x++)
                {
                    currB += read[index];
                    currG += read[index + 1];
                    currR += read[index + 2];
                    blu[y, x] = currB;
                    grn[y, x] = currG;
                    red[y, x] = currR;
                    index += 3;
                }
                // Steps back to the row's last pixel, which the right padding repeats.
                index -= 3;
                for (int x = w + topLeftBoundaryPx; x < w + extraPxWH; x++)
                {
                    currB += read[index];
                    currG += read[index + 1];
                    currR += read[index + 2];
                    blu[y, x] = currB;
                    grn[y, x] = currG;
                    red[y, x] = currR;
                }
            });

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

        /// <summary>
        /// Compute a summed area table, where the return value is the running total of all pixel components above and to the left of each pixel.
        /// This version is appropriate for single channel raster attributes with small values where over or underflow is not a concern.
        /// </summary>
        public static unsafe void SummedAreaTable(float* read, int w, int h, int radius, out double[,] SAT)
        {
            // Builds the padded table that the first ComputeFromSAT reads, using the same radius.
            // For example, w = 3, h = 2 and radius 1 give 5 rows by 6 columns. Totals accumulate
            // in double, and the source is read as w floats per row.
            int topLeftBoundaryPx = radius + 1;
            int bottomRightBoundaryPx = radius;
            int extraPxWH = topLeftBoundaryPx + bottomRightBoundaryPx;

            double[,] sumTemp = new double[h + extraPxWH, w + extraPxWH];

            int stride = w;
            Parallel.For(0, h + extraPxWH, y =>
            {
                double valCurrent = 0;
                int index = (y - topLeftBoundaryPx) * stride;
                // The clamp maps padding rows above the image to row 0 and padding rows below it
                // to row h - 1.
                index = index.Bound(0, (h - 1) * stride);
                for (int x = 0; x < topLeftBoundaryPx; x++)
                {
                    valCurrent += read[index];
                    sumTemp[y, x] = valCurrent;
                }
                for (int x = topLeftBoundaryPx; x < w + topLeftBoundaryPx; x++)
                {
                    valCurrent += read[index];
                    sumTemp[y, x] = valCurrent;
                    index++;
                }
                // index ends one past the row, so it steps back so the right padding repeats the
                // last pixel.
                index--;
                for (int x = w + topLeftBoundaryPx; x < w + extraPxWH; x++)
                {
                    valCurrent += read[index];
                    sumTemp[y, x] = valCurrent;
                }
            });

            Parallel.For(0, w + extraPxWH, x =>
            {
                for (int y = 1; y < h + extraPxWH; y++)
                {
                    sumTemp[y, x] += sumTemp[y - 1, x];
                }
            });

            SAT = sumTemp;
        }

        /// <summary>
        /// Compute a summed area table, where the return value is the running total of all pixel components above and to the left of each pixel.
        /// This version is appropriate for single channel raster attributes with small values where over or underflow is not a concern.
        /// Pixels stored with NoData Value of -9999 are treated as null, and their values are counted into the invalidDataCount matrix, where SAT will not add inValidDataCount to an aggregate function/convolution
        /// </summary>
        public static unsafe void SummedAreaTable(float* read, int w, int h, int radius, out double[,] SAT, out int[,] invalidDataCount)
        {
            // Uses the same layout as the overload above, plus a parallel count table. -9999 cells
            // add to the count instead of the sum, and each padding copy of a NoData edge pixel
            // counts again.
            int topLeftBoundaryPx = radius + 1;
            int bottomRightBoundaryPx = radius;
            int extraPxWH = topLeftBoundaryPx + bottomRightBoundaryPx;

            double[,] sumTemp = new double[h + extraPxWH, w + extraPxWH];
            int[,] invalidTemp = new int[h + extraPxWH, w + extraPxWH];

            int stride = w;
            Parallel.For(0, h + extraPxWH, y =>
            {
                double valCurrent = 0;
                int invalidCurrent = 0;
                int index = (y - topLeftBoundaryPx) * stride;
                index = index.Bound(0, (h - 1) * stride);
                for (int x = 0; x < topLeftBoundaryPx; x++)
                {
                    var v = read[index];
                    // This is an exact float comparison, so only the exact -9999 marker counts as
                    // NoData.
                    if (v == -9999f)
                    {
                        invalidCurrent++;
                    }
                    else
                    {
                        valCurrent += read[index];
                    }
                    sumTemp[y, x] = valCurrent;
                    invalidTemp[y, x] = invalidCurrent;
                }
                for (int x = topLeftBoundaryPx; x < w + topLeftBoundaryPx; x++)
                {
                    var v = read[index];
                    if (v == -9999f)
                    {
                        invalidCurrent++;
                    }
                    else
                    {
                        valCurrent += v;
                    }
                    sumTemp[y, x] = valCurrent;
                    invalidTemp[y, x] = invalidCurrent;
                    index++;
                }
                index--;
                for (int x = w + topLeftBoundaryPx; x < w + extraPxWH; x++)
                {
                    var v = read[index];
                    if (v == -9999f)
                    {
                        invalidCurrent++;
                    }
                    else
                    {
                        valCurrent += v;
                    }
                    sumTemp[y, x] = valCurrent;
                    invalidTemp[y, x] = invalidCurrent;
                }
            });

            Parallel.For(0, w + extraPxWH, x =>
            {
                for (int y = 1; y < h + extraPxWH; y++)
                {
                    sumTemp[y, x] += sumTemp[y - 1, x];
                    // Both tables get their column pass together, keeping sums and counts aligned
                    // cell for cell.
                    invalidTemp[y, x] += invalidTemp[y - 1, x];
                }
            });

            SAT = sumTemp;
            invalidDataCount = invalidTemp;
        }

    }
}
