using System;

using Geospatial.Vectors;

using Utility;

using Math = System.Math;

namespace Geospatial.Rasters
{
    /// <summary>This wraps two raster rows, representing a 2x2 "render block" of cells.
    /// This is used for computing the elevation of render block cells.</summary>
    public struct RenderBlockD
    {
        /// <summary>
        /// Double-precision block with no neighbour tiles. Blocks on the last row and column always
        /// repeat a for the corners that lie outside the tile.
        /// </summary>
        private RasterDefinition _sourceRaster;
        private double[] _values;
        private int _maxRow;
        private int _maxCol;
        private int _row;
        private int _col;
        private int _n;
        private bool _retnVal;

        private double _a;

        private double _b;

        private double _c;

        private double _d;

        private double _e2;


        public RenderBlockD(RasterDefinition tile, double[] tileValues)
        {
            // Resets the struct so that every field is assigned before SetTile is called.
            this = new RenderBlockD();
            SetTile(tile, tileValues);
        }

        public void SetTile(RasterDefinition sourceRaster, double[] values)
        {
            _sourceRaster = sourceRaster;
            _values = values;
            _maxRow = sourceRaster.Rows - 1; // local rows and columns
            _maxCol = sourceRaster.Cols - 1;
            _row = -1;
            _col = -1;
            _n = -1;
        }


        /// <summary>Return the render block-registered raster corresponding to the tile being proccessed.</summary>
        /// <remarks>The render block-registered raster has one fewer row and column than the parent
        /// raster such that the render block's pixel centers are located at the lower-right corner of the raster's
        /// final upper-right tile, preserving the original extent.
        /// 
        /// Note that center registration is not an option--to do so would require transferring an 
        /// additional row and column for each tile which is problematic as i) we're thinking relatively small,
        /// say 32x32 and ii) edge tiles would have inconsistent dimensions.</remarks>
        /// <returns>The render block.</returns>
        public RasterDefinition GetRenderBlockRasterDefinition()
        {
            double halfCellSize = 0.5 * _sourceRaster.CellSize;

            Point renderBlockUpperLeft = _sourceRaster.Extent.UpperLeft.Translate(halfCellSize, -halfCellSize);
            // Always one row and one column smaller than the source; for example, 32x32 gives
            // 31x31.
            return new RasterDefinition(renderBlockUpperLeft, _sourceRaster.CellSize, _sourceRaster.Rows - 1, _sourceRaster.Cols - 1);
        }

        /// <summary>Retrieves all four raster values corresponding to a render block position and compute their mean.</summary>
        /// <param name="rbRow"></param>
        /// <param name="rbCol"></param>
        /// <returns>The interpolated value is returned as E2.</returns>
        public bool SetPixel(int rbRow, int rbCol)
        {
            // Returns the cached result for the same block. SetTile resets the cache key.
            if (rbRow == _row && rbCol == _col)
                return _retnVal;

            _row = rbRow;
            _col = rbCol;

            // The four current values correspond to the render block, which is the pixel coordinates of the lower-right corner.
            // The render block registered raster has one less row and col than _sourceRaster.
            _n = _col + _row * _sourceRaster.Cols;

            _a = _values[_n];

            // Boundary Conditions
            if (rbCol == _maxCol)
            {
                if (rbRow == _maxRow)
                {
                    // Corner block: flat at a.
                    _b = _a;
                    _c = _a;
                    _d = _a;
                }
                else
                {
                    // On the last column, b and c repeat a, while d still comes from the next row
                    // of this tile.
                    _b = _a;
                    _c = _a;
                    _d = _values[_n + _sourceRaster.Cols];
                }
            }
            else if (rbRow == _maxRow)
            {
                // On the last row, b comes from the cell to the right, and c and d repeat a.
                _b = _values[_n + 1];
                _c = _a;
                _d = _a;
            }
            else
            {
                _b = _values[_n + 1];
                _c = _values[_n + _sourceRaster.Cols + 1];
                _d = _values[_n + _sourceRaster.Cols];
            }

            // -9999 marks no data. Any no-data corner makes the block invalid, and _e2 is left
            // unchanged.
            if (_a == -9999.0d || _b == -9999.0d || _c == -9999.0d || _d == -9999.0d)
            {
                _retnVal = false;
                return false;
            }
            else
            {
                // Half the sum, which is twice the mean. Corners 10, 12, 14 and 16 give 26, and
                // the centre interpolates to 13.
                _e2 = (_a + _b + _c + _d) * 0.5;
                _retnVal = true;

                return true;
            }
        }

        /// <summary>Retrieves all four raster values corresponding to a render block position and compute their mean.
        /// The is valid because the boundary conditions have been statisfied.</summary>
        /// <param name="rbRow"></param>
        /// <param name="rbCol"></param>
        /// <returns>The interpolated value is returned as E2.</returns>
        public bool SetPixel_NoPerimeterCheck(int rbRow, int rbCol)
        {
            if (rbRow == _row && rbCol == _col)
                return _retnVal;

            _row = rbRow;
            _col = rbCol;

            // The four current values correspond to the render block, which is the pixel coordinates of the lower-right corner.
            // The render block registered raster has one less row and col than _sourceRaster.
            _n = _col + _row * _sourceRaster.Cols;

            // Requires rbRow < _maxRow and rbCol < _maxCol. Otherwise the reads wrap into the next
            // row or pass the end of the array.
            _a = _values[_n];
            _b = _values[_n + 1];
            _c = _values[_n + _sourceRaster.Cols + 1];
            _d = _values[_n + _sourceRaster.Cols];


            if (_a == -9999.0d || _b == -9999.0d || _c == -9999.0d || _d == -9999.0d)
            {
                _retnVal = false;
                return false;
            }
            else
            {
                _e2 = (_a + _b + _c + _d) * 0.5;
                _retnVal = true;

                return true;
            }
        }

        /// <summary>Given the fractional coordinates, xfrac and yfrac along with the 2nd-order difference E2,
        /// compute the interpolated value.</summary>
        /// <param name="xfrac">Tile X fraction in region 0...1</param>
        /// <param name="yfrac">Tile Y fraction in region 0...1</param>
        /// <returns>Interpolated value.</returns>
        public double Interpolate(float xfrac, float yfrac)
        {
            //             ^
            //             |
            //    /c\      |      /b\
            //      |      |      |
            //    --+------+------+-->
            //      |      |      |
            //    \d/      |      \a/
            //             |

            double oneMinusYFrac = 1.0f - yfrac;

            // Four triangles meet at the centre value _e2 / 2. The corners are a (0,0), b (1,0), c
            // (1,1) and d (0,1).
            if (xfrac > yfrac)	// Triangle TOP and RIGHT
            {
                if (xfrac < oneMinusYFrac)   //  TOP
                {
                    //  (0...1, 0...1+1)

                    double b = _b - _a;
                    double c = _e2 - (_a + _b);
                    return _a + (b * xfrac) + (c * yfrac);
                }
                else // RIGHT
                {
                    double d = _e2 - (_b + _c);
                    double f = _c - _b;
                    return _b + (d * (1.0f - xfrac)) + (f * yfrac);
                }
            }
            else // Triangle BOTTOM and LEFT
            {
                if (xfrac > oneMinusYFrac)   // BOTTOM
                {
                    // 0...1+1, 0...1
                    double g = _c - _d;
                    double h = _e2 - (_c + _d);
                    return _d + (g * xfrac) + (h * oneMinusYFrac);
                }
                else // LEFT
                {
                    double i = _e2 - (_d + _a);
                    double l = _d - _a;
                    return _a + (i * xfrac) + (l * yfrac);
                }
            }
        }
    }
}
