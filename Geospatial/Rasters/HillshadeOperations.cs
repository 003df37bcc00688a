/*
 * Turns a row-major grid of elevations into per-cell shading colours and contour or ridge
 * markings. The hill-shade routines run Horn's 3×3 kernel over every interior cell, one row per
 * iteration. Each cell's slope and facing direction become the cosine of its angle to the light.
 * That cosine is stored as the alpha byte of an otherwise black colour, so deeper shade is more
 * opaque. Border cells are then copied from their inner neighbours. The array and Memory overloads
 * of ComputeHillShadeUnsafe only pin their buffers and hand raw pointers to one private routine.
 * Contours compare values divided by the interval and mark one cell of each neighbour pair that
 * straddles a whole number.
 */
using Geospatial.Vectors;
using System;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Fast hill-shading, based on Horn's algorithm.
    /// </summary>
    public static class HillshadeOperations
    {
        /// <summary>
        /// Defaults for the light direction, in the degree scale the angle parameters take, and for
        /// the z-factor, which multiplies the gradient length.
        /// </summary>
        public const float AzimuthDefault = 315;
        public const float ZenithDefault = 45;
        public const float ZfactorDefault = 3;

        /// <summary>
        /// Writes one colour per cell of values (Rows×Cols, row-major) into outputGreyscaleBuffer,
        /// and both arrays must hold at least Rows*Cols entries. azimuth_deg is a compass bearing
        /// measured clockwise from north, altitude_deg the light's height above the horizon, and
        /// alpha the opacity of a fully shaded cell. Interior cells are computed first and the
        /// outer ring is copied in afterwards. With fewer than three rows or columns, the ring
        /// keeps what the buffer already held.
        /// </summary>
        public static void ComputeHillShade(RasterDefinition raster, float[] values, byte alpha, float altitude_deg, float azimuth_deg, float zfactor,
            int[] outputGreyscaleBuffer)
        {
            float cellSize = (float)raster.CellSize;

            // Horn's kernel weights each side 1-2-1, so a weighted difference spans eight cell
            // widths; multiplying by this turns it into rise per unit of ground distance.
            float invcellsize8 = (float)(1 / (cellSize * 8));
            // The zenith angle is measured from straight up: altitude 45 gives 45, and altitude 90
            // (light overhead) gives 0.
            double zenith_rad = (90 - altitude_deg) * System.Math.PI / 180.0;
            float cos_zenith = (float)System.Math.Cos(zenith_rad);
            float sin_zenith = (float)System.Math.Sin(zenith_rad);
            // Converts a compass bearing (clockwise from north) to a mathematical angle
            // (counter-clockwise from east), the convention of the Atan2 result below: 315 becomes
            // 135, and 45 becomes 405, wrapped to 45.
            float azimuth = 360 - azimuth_deg + 90;
            if (azimuth > 360)
                azimuth = azimuth - 360;
            float azimuthRad = (float)(azimuth * System.Math.PI / 180.0);

            // A flat cell has slope 0, so its shade cosine reduces to cos_zenith; the colour is
            // that shade, precomputed once and truncated rather than rounded. With alpha 255 and
            // altitude 45, 255 × (1 − 0.7071) ≈ 74.7, which is stored as 74 in the top byte.
            uint flatColorByte = (uint)(alpha * (1.0f - cos_zenith)) << 24;
            uint[] flatColorArray = { flatColorByte };
            int[] flatCellColor = new int[1];
            // BlockCopy reinterprets the uint's bits as an int, so a top byte of 128 or more lands
            // in the sign bit as a negative value instead of failing a conversion.
            System.Buffer.BlockCopy(flatColorArray, 0, flatCellColor, 0, 4);
            int flatColor = flatCellColor[0];

            int rows = raster.Rows;
            int cols = raster.Cols;

            // The four bytes are copied in memory order, so on a little-endian machine the int is
            // alpha << 24: black at full opacity, used for faces turned away from the light.
            System.Buffer.BlockCopy(new byte[4] { 0, 0, 0, alpha }, 0, flatCellColor, 0, 4);
            int alphaBlack = flatCellColor[0];

            // Only rows 1 to rows−2 and columns 1 to cols−2 are shaded, because each cell reads
            // all eight neighbours; each iteration writes cells of its own row only.
            System.Threading.Tasks.Parallel.For(1, rows - 1, (row) =>
            {
                for (int col = 1; col < cols - 1; col++)
                {
                    int cellIdx = row * cols + col;

                    // cell1..cell9 are the 3×3 window in reading order, with the centre cell5 not
                    // needed; any neighbour equal to the no-data marker makes the cell invalid.
                    float cell1 = values[cellIdx - cols - 1];
                    float cell2 = values[cellIdx - cols];
                    float cell3 = values[cellIdx - cols + 1];
                    float cell4 = values[cellIdx - 1];
                    float cell6 = values[cellIdx + 1];
                    float cell7 = values[cellIdx + cols - 1];
                    float cell8 = values[cellIdx + cols];
                    float cell9 = values[cellIdx + cols + 1];

                    if (cell1 != RasterExtensionMethods.DefaultNoDataValue &&
                        cell2 != RasterExtensionMethods.DefaultNoDataValue &&
                        cell3 != RasterExtensionMethods.DefaultNoDataValue &&
                        cell4 != RasterExtensionMethods.DefaultNoDataValue &&
                        cell6 != RasterExtensionMethods.DefaultNoDataValue &&
                        cell7 != RasterExtensionMethods.DefaultNoDataValue &&
                        cell8 != RasterExtensionMethods.DefaultNoDataValue &&
                        cell9 != RasterExtensionMethods.DefaultNoDataValue)
                    {

                        // nw_x is the 1-2-1 weighted right column minus the left column, and nw_y
                        // is the row below minus the row above. Example: with 12 down the right
                        // column and 10 down the left, nw_x = 48 − 40 = 8.
                        float nw_x = cell3 + cell6 + cell6 + cell9 - (cell1 + cell4 + cell4 + cell7);
                        float nw_y = cell7 + cell8 + cell8 + cell9 - (cell1 + cell2 + cell2 + cell3);

                        // Both differences exactly zero means a flat window, which takes the
                        // shared flat colour and skips the trigonometry.
                        if (nw_x == 0f && nw_y == 0f)
                        {
                            outputGreyscaleBuffer[cellIdx] = flatColor;
                        }
                        else
                        {
                            // Continuing the example with cell size 10, nw_x becomes 8 / 80 = 0.1,
                            // a rise of 0.1 per unit of distance.
                            nw_x *= invcellsize8;
                            nw_y *= invcellsize8;

                            // norm_xy is the tangent of the exaggerated slope, and 1/sqrt(tan²+1)
                            // and tan/sqrt(tan²+1) are its cosine and sine. Example: gradient 0.1
                            // with zfactor 3 gives 0.3, norm_xyz ≈ 1.0440, cosine ≈ 0.9578 and
                            // sine ≈ 0.2873.
                            float norm_xy = zfactor * (float)System.Math.Pow(nw_x * nw_x + nw_y * nw_y, 0.5);
                            float norm_xyz = (float)System.Math.Pow(norm_xy * norm_xy + 1f, 0.5);
                            float invNormXyz = (float)(1.0 / norm_xyz);  // Inverted.

                            float cos_emerge_rad = invNormXyz; // already inverted.
                            float sin_emerge_rad = norm_xy * invNormXyz;

                            // slope_xy_rad is the downhill facing direction, in the same angle
                            // convention as azimuthRad and wrapped into [0, 2π). Terrain rising to
                            // the right (nw_x > 0, nw_y = 0) gives Atan2(0, −x) = π, the same
                            // angle that azimuth 270 converts to. When nw_x is zero, the sign of
                            // nw_y picks π/2 or 3π/2 directly.
                            double slope_xy_rad = 0.0;
                            if (nw_x != 0f)
                            {
                                slope_xy_rad = System.Math.Atan2(nw_y, -nw_x);

                                if (slope_xy_rad < 0.0)
                                    slope_xy_rad += 2.0 * System.Math.PI;
                            }
                            else if (nw_y > 0f)
                            {
                                slope_xy_rad = 0.5 * System.Math.PI;
                            }
                            else if (nw_y < 0f)
                            {
                                slope_xy_rad = 1.5 * System.Math.PI;
                            }

                            // Cosine of the angle between the surface normal and the light: cos
                            // zenith·cos slope + sin zenith·sin slope·cos(light − aspect).
                            // Example: altitude 45, the slope above, and light from 270, so the
                            // last factor is 1: 0.7071×0.9578 + 0.7071×0.2873 ≈ 0.8805.
                            float cosShadeAngle = (float)cos_zenith * cos_emerge_rad + (float)sin_zenith * sin_emerge_rad * (float)System.Math.Cos(azimuthRad - slope_xy_rad);

                            // A positive value means the face is lit, and its opacity is alpha ×
                            // (1 − cosine), rounded, so brighter faces are more transparent; the
                            // example gives round(255 × 0.1195) = 30. Zero or less means the face
                            // turns away from the light and gets full-opacity black.
                            if (cosShadeAngle > 0f)
                            {
                                int intAshade = (int)System.Math.Round(alpha * (1f - cosShadeAngle));
                                outputGreyscaleBuffer[cellIdx] = intAshade << 24;
                            }
                            else
                            {
                                outputGreyscaleBuffer[cellIdx] = alphaBlack;
                            }
                        }
                    }
                    else
                    {
                        outputGreyscaleBuffer[cellIdx] = 0;  // Alpha serves as validity flag.
                    }
                }
            });

            // Fills the outer ring from inside: the first row copies row 1 and the last row copies
            // row rows−2, with BlockCopy offsets in bytes, hence sizeof(int). Rows are filled
            // before columns, so each corner ends up with its diagonal interior neighbour's
            // colour.
            if (rows > 2)
            {
                System.Buffer.BlockCopy(outputGreyscaleBuffer, (cols) * sizeof(int), outputGreyscaleBuffer, 0, cols * sizeof(int));
                System.Buffer.BlockCopy(outputGreyscaleBuffer, (cols) * (rows - 2) * sizeof(int), outputGreyscaleBuffer, (cols) * (rows - 1) * sizeof(int), cols * sizeof(int));
            }

            if (cols > 2)
            {
                // Column 0 takes column 1 and the last column takes the one before it, in every
                // row including the first and last rows just filled.
                for (int ri = 0; ri < rows; ri++)
                {
                    int startindex = ri * cols;
                    outputGreyscaleBuffer[startindex] = outputGreyscaleBuffer[startindex + 1];
                    startindex += cols - 1;
                    outputGreyscaleBuffer[startindex] = outputGreyscaleBuffer[startindex - 1];
                }
            }
        }

        /// <summary>
        /// Pointer version of ComputeHillShade with the same kernel, colours and border fill, using
        /// Utility.MathHelpers.FastSqrt for both square roots. intent selects serial or Parallel.For row
        /// processing; any other value throws before a cell is written.
        /// </summary>
        public static unsafe void ComputeHillShadeUnsafe(RasterDefinition raster, float[] values, byte alpha, float altitude_deg, float azimuth_deg, float zfactor, int[] outputGreyscaleBuffer,
            Utility.ParallelizationIntent intent = Utility.ParallelizationIntent.ParallelFor)
        {
            // fixed pins both arrays so the garbage collector cannot move them while the pointer
            // routine runs. Their lengths are not checked, so each must hold at least Rows*Cols
            // entries.
            fixed (float* ptrV = values)
            fixed (int* ptrO = outputGreyscaleBuffer)
                ComputeHillShadeUnsafe(raster, ptrV, alpha, altitude_deg, azimuth_deg, zfactor, RasterExtensionMethods.DefaultNoDataValue, ptrO, intent);
        }

        /// <summary>
        /// The same shading over memory buffers, with noDataValue marking the cells without data.
        /// </summary>
        public static unsafe void ComputeHillShadeUnsafe(RasterDefinition raster, Memory<float> values, byte alpha, float altitude_deg, float azimuth_deg, float zfactor, float noDataValue, Memory<int> outputGreyscaleBuffer,
            Utility.ParallelizationIntent intent = Utility.ParallelizationIntent.ParallelFor)
        {
            // The handles keep both buffers pinned until the shading call returns, and using
            // releases them afterwards.
            using var pinV = values.Pin();
            using var pinO = outputGreyscaleBuffer.Pin();
            ComputeHillShadeUnsafe(raster, (float*)pinV.Pointer, alpha, altitude_deg, azimuth_deg, zfactor, noDataValue, (int*)pinO.Pointer, intent);
        }

        private static unsafe void ComputeHillShadeUnsafe(RasterDefinition raster, float* ptrV, byte alpha, float altitude_deg, float azimuth_deg, float zfactor, float noDataValue, int* ptrO,
            Utility.ParallelizationIntent intent)
        {
            // Same setup as ComputeHillShade, including the compass-to-math azimuth conversion and
            // the flat colour; the cell-size factor is computed in float here.
            float cellSize = (float)raster.CellSize;

            float invcellsize8 = (1.0f / cellSize) * 0.125f;
            double zenith_rad = (90 - altitude_deg) * System.Math.PI / 180.0;
            float cos_zenith = (float)System.Math.Cos(zenith_rad);
            float sin_zenith = (float)System.Math.Sin(zenith_rad);

            float azimuth = 360 - azimuth_deg + 90;
            if (azimuth > 360)
                azimuth = azimuth - 360;
            float azimuthRad = (float)(azimuth * System.Math.PI / 180.0);

            uint flatColorByte = (uint)(alpha * (1.0f - cos_zenith)) << 24;
            // Reads the uint's bits through an int pointer, the same reinterpretation BlockCopy
            // performs in the array version.
            int flatCellColor = *((int*)&flatColorByte);

            int rows = raster.Rows;
            int cols = raster.Cols;
            // The interior pass writes through raw pointers without bounds checks; this span of
            // Rows*Cols serves the border fill, where indexing is checked.
            var outputGreyscaleBuffer = new Span<int>(ptrO, rows * cols);

            // Same byte order as in the array version, giving alpha << 24 on little-endian
            // machines.
            byte* bPtr = stackalloc byte[4] { 0, 0, 0, alpha };

            int alphaBlack = *((int*)bPtr);

            {
                {
                    int* tmpO = ptrO;
                    float* tmpV = ptrV;

                    // RowAction shades columns 1 to cols−2 of one interior row with the same
                    // kernel, colour rules and flat case as ComputeHillShade, comparing neighbours
                    // against the caller's noDataValue.
                    Action<int> RowAction = (row) =>
                    {
                        for (int col = 1; col < cols - 1; col++)
                        {
                            int cellIdx = row * cols + col;

                            float cell1 = tmpV[cellIdx - cols - 1];
                            float cell2 = tmpV[cellIdx - cols];
                            float cell3 = tmpV[cellIdx - cols + 1];
                            float cell4 = tmpV[cellIdx - 1];
                            float cell6 = tmpV[cellIdx + 1];
                            float cell7 = tmpV[cellIdx + cols - 1];
                            float cell8 = tmpV[cellIdx + cols];
                            float cell9 = tmpV[cellIdx + cols + 1];

                            if (cell1 != noDataValue &&
                                cell2 != noDataValue &&
                                cell3 != noDataValue &&
                                cell4 != noDataValue &&
                                cell6 != noDataValue &&
                                cell7 != noDataValue &&
                                cell8 != noDataValue &&
                                cell9 != noDataValue)
                            {
                                float nw_x = cell3 + cell6 + cell6 + cell9 - (cell1 + cell4 + cell4 + cell7);
                                float nw_y = cell7 + cell8 + cell8 + cell9 - (cell1 + cell2 + cell2 + cell3);

                                if (nw_x == 0f && nw_y == 0f)
                                {
                                    tmpO[cellIdx] = flatCellColor;
                                }
                                else
                                {
                                    nw_x *= invcellsize8;
                                    nw_y *= invcellsize8;

                                    float norm_xy = zfactor * (float)Utility.MathHelpers.FastSqrt(nw_x * nw_x + nw_y * nw_y);
                                    float norm_xyz = Utility.MathHelpers.FastSqrt(norm_xy * norm_xy + 1f);
                                    float invNormXyz = 1.0f / norm_xyz;  // this value is already inverted.

                                    float cos_emerge_rad = invNormXyz;
                                    float sin_emerge_rad = norm_xy * invNormXyz; // instead of dividing here, inverted the value above and now we multiple here.

                                    double slope_xy_rad = 0.0;
                                    if (nw_x != 0f)
                                    {
                                        slope_xy_rad = System.Math.Atan2(nw_y, -nw_x);

                                        if (slope_xy_rad < 0.0)
                                            slope_xy_rad += 2.0 * System.Math.PI;
                                    }
                                    else if (nw_y > 0f)
                                    {
                                        slope_xy_rad = 0.5 * System.Math.PI;
                                    }
                                    else if (nw_y < 0f)
                                    {
                                        slope_xy_rad = 1.5 * System.Math.PI;
                                    }

                                    float cosShadeAngle = (float)cos_zenith * cos_emerge_rad + (float)sin_zenith * sin_emerge_rad * (float)System.Math.Cos(azimuthRad - slope_xy_rad);

                                    if (cosShadeAngle > 0f)
                                    {
                                        int intAshade = (int)System.Math.Round(alpha * (1f - cosShadeAngle));
                                        tmpO[cellIdx] = intAshade << 24;
                                    }
                                    else
                                    {
                                        tmpO[cellIdx] = alphaBlack;
                                    }
                                }
                            }
                            else
                            {
                                tmpO[cellIdx] = 0;  // Alpha serves as validity flag.
                            }
                        }
                    };

                    // Serial runs rows 1 to rows−2 in order on the calling thread, and ParallelFor
                    // hands them to Parallel.For. In both cases each row writes only its own
                    // cells, and the border fill below starts once every row has finished.
                    if (intent == Utility.ParallelizationIntent.Serial)
                    {
                        for (int row = 1; row < rows - 1; row++)
                        {
                            RowAction(row);
                        }
                    }
                    else if (intent == Utility.ParallelizationIntent.ParallelFor)
                    {
                        System.Threading.Tasks.Parallel.For(1, rows - 1, (row) =>
                        {
                            RowAction(row);
                        });
                    }
                    else
                        throw new ArgumentOutOfRangeException(nameof(intent));
                }
            }

            // Border fill as in the array version: rows first, then columns, so corners take their
            // diagonal neighbours.
            if (rows > 2)
            {
                outputGreyscaleBuffer.Slice(cols, cols).CopyTo(outputGreyscaleBuffer.Slice(0, cols));
                outputGreyscaleBuffer.Slice(cols * (rows - 2), cols).CopyTo(outputGreyscaleBuffer.Slice(cols * (rows - 1), cols));
            }

            if (cols > 2)
            {
                for (int ri = 0; ri < rows; ri++)
                {
                    int startindex = ri * cols;
                    outputGreyscaleBuffer[startindex] = outputGreyscaleBuffer[startindex + 1];
                    startindex += cols - 1;
                    outputGreyscaleBuffer[startindex] = outputGreyscaleBuffer[startindex - 1];
                }
            }
        }

        /// <summary>
        /// Marks the centre of each interior 3×3 window with contourColor when it is strictly
        /// higher than both cells of any opposite pair through it: either diagonal, the column, or
        /// the row. Example: cell2 = 5, cell5 = 7 and cell8 = 6 mark the cell. All nine values, the
        /// centre included, must differ from the no-data marker. Other cells of colors, and the
        /// whole outer ring, keep their previous values.
        /// </summary>
        private static void ComputeRidges(RasterDefinition raster, float[] values, int contourColor, int[] colors)
        {
            int rows = raster.Rows;
            int cols = raster.Cols;

            System.Threading.Tasks.Parallel.For(1, rows - 1, (row) =>
            {
                for (int col = 1; col < cols - 1; col++)
                {
                    int cellIdx = row * cols + col;

                    float cell1 = values[cellIdx - cols - 1];
                    float cell2 = values[cellIdx - cols];
                    float cell3 = values[cellIdx - cols + 1];
                    float cell4 = values[cellIdx - 1];
                    float cell5 = values[cellIdx];
                    float cell6 = values[cellIdx + 1];
                    float cell7 = values[cellIdx + cols - 1];
                    float cell8 = values[cellIdx + cols];
                    float cell9 = values[cellIdx + cols + 1];

                    if (cell1 != RasterExtensionMethods.DefaultNoDataValue &&
                        cell2 != RasterExtensionMethods.DefaultNoDataValue &&
                        cell3 != RasterExtensionMethods.DefaultNoDataValue &&
                        cell4 != RasterExtensionMethods.DefaultNoDataValue &&
                        cell5 != RasterExtensionMethods.DefaultNoDataValue &&
                        cell6 != RasterExtensionMethods.DefaultNoDataValue &&
                        cell7 != RasterExtensionMethods.DefaultNoDataValue &&
                        cell8 != RasterExtensionMethods.DefaultNoDataValue &&
                        cell9 != RasterExtensionMethods.DefaultNoDataValue)
                    {
                        // All four tests set the same colour, so their order only decides which
                        // one ends the chain.
                        if (cell1 < cell5 && cell9 < cell5)
                        {
                            colors[cellIdx] = contourColor;
                        }
                        else if (cell3 < cell5 && cell7 < cell5)
                        {
                            colors[cellIdx] = contourColor;
                        }
                        else if (cell2 < cell5 && cell8 < cell5)
                        {
                            colors[cellIdx] = contourColor;
                        }
                        else if (cell4 < cell5 && cell6 < cell5)
                        {
                            colors[cellIdx] = contourColor;
                        }
                    }
                }
            });
        }

        /// <summary>
        /// Draws lines into outColors wherever values cross a multiple of contourInterval.
        /// bufferValues is scratch of at least Rows*Cols entries and is overwritten. outColors is
        /// written only where a line passes, so the caller supplies its background. Values are
        /// first divided by the interval so that every whole number is a level. Each cell is then
        /// compared with the neighbour above and the one to the right.
        /// </summary>
        public static void ComputeRasterContours(RasterDefinition raster, float[] values, float[] bufferValues, float contourInterval, int contourColor, int[] outColors)
        {
            var cellContour = bufferValues;
            // Starting from no-data keeps row 0 and the first and last columns out of every
            // comparison, since the scaling pass never writes them.
            Utility.Buffers.ArraySetAll(cellContour, RasterExtensionMethods.DefaultNoDataValue);

            int rows = raster.Rows;
            int cols = raster.Cols;

            float invContour = 1.0f / contourInterval;

            // Covers rows 1 to rows−1 and columns 1 to cols−2; cellIdx starts one before the first
            // column and is incremented before use. Example: interval 10 turns 47 into 4.7 and 39
            // into 3.9.
            System.Threading.Tasks.Parallel.For(1, rows, (row) =>
            {
                int cellIdx = row * cols;

                for (int col = 1; col < cols - 1; col++)
                {
                    cellIdx++;

                    float cell1 = values[cellIdx];

                    if (cell1 != RasterExtensionMethods.DefaultNoDataValue)
                    {
                        cellContour[cellIdx] = cell1 * invContour;
                    }
                }
            });

            // Each valid cell is paired with the cell above (cellIdx − cols) and the cell to its
            // right (cellIdx + 1). In row 1, and in the column before the last, that neighbour is
            // still no-data and the pair is skipped.
            System.Threading.Tasks.Parallel.For(1, rows, (row) =>
            {
                int cellIdx = row * cols;

                for (int col = 1; col < cols - 1; col++)
                {
                    cellIdx++;

                    float vc = cellContour[cellIdx];
                    if (vc != RasterExtensionMethods.DefaultNoDataValue)
                    {
                        int vnIdx = cellIdx - cols;
                        float vn = cellContour[vnIdx];
                        if (vn != RasterExtensionMethods.DefaultNoDataValue)
                        {
                            ContourRasterEdge(contourColor, vc, vn, ref outColors[cellIdx], ref outColors[vnIdx]);
                        }

                        int veIdx = cellIdx + 1;
                        float ve = cellContour[veIdx];
                        if (ve != RasterExtensionMethods.DefaultNoDataValue)
                        {
                            ContourRasterEdge(contourColor, vc, ve, ref outColors[cellIdx], ref outColors[veIdx]);
                        }
                    }
                }
            });
        }

        /// <summary>
        /// Takes the level floor(larger value), and if the smaller value lies strictly below it,
        /// colours whichever cell is nearer that level, with ties going to the smaller-valued cell.
        /// Example: va 4.7 and vb 3.9 give level 4 with distances 0.7 and 0.1, so cb is coloured. A
        /// larger value exactly on a level, as 4.0 against 3.5, colours its own cell. Equal values
        /// colour nothing, and only this one level is tested even when a pair spans several.
        /// </summary>
        private static void ContourRasterEdge(int contourColor, float va, float vb, ref int ca, ref int cb)
        {
            if (va > vb)
            {
                var min = (float)System.Math.Floor(va);
                if (vb < min)
                {
                    if (va - min < min - vb)
                    {
                        ca = contourColor;
                    }
                    else
                    {
                        cb = contourColor;
                    }
                }
            }
            else if (va < vb)
            {
                var min = (float)System.Math.Floor(vb);
                if (va < min)
                {
                    if (vb - min < min - va)
                    {
                        cb = contourColor;
                    }
                    else
                    {
                        ca = contourColor;
                    }
                }
            }
        }
    }
}
