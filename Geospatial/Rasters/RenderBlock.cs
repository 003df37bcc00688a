using System;

using Geospatial.Vectors;

using Utility;

using Math = System.Math;

namespace Geospatial.Rasters
{
    /// <summary>This wraps two raster rows, representing a 2x2 "render block" of cells.
    /// This is used for computing the elevation of render block cells.</summary>
    public struct RenderBlock
    {

        /// <summary>
        /// Holds the four corner values a, b, c, d of the current block and _e2, which is half
        /// their sum. The result of the last SetPixel call is cached under (_row, _col).
        /// </summary>
        private RasterDefinition _sourceRaster;
        private float[] _values;
        private int _maxRow;
        private int _maxCol;
        private int _row;
        private int _col;
        private int _n;
        private bool _retnVal;

        private float _a;

        private float _b;

        private float _c;

        private float _d;

        private float _e2;

        /// <summary>
        /// Neighbouring tiles. When set, the last row and column of this tile form complete blocks
        /// from their values instead of repeating a.
        /// </summary>
        private readonly TileWithNeighbors<float> _mrRogers;

        public RenderBlock(TileWithNeighbors<float> neighborInfo)
            : this(neighborInfo.Center)
        {
            // Assigned after the chained constructor, which leaves this field null.
            _mrRogers = neighborInfo;
        }

        public RenderBlock(RasterData<float> rd) : this(rd.Raster, rd.Data) { }

        public RenderBlock(RasterDefinition tile, float[] tileValues)
        {
            // A struct constructor must assign every field before it calls a member, so the struct
            // is reset first. _mrRogers stays null on this path.
            this = new RenderBlock();
            SetTile(tile, tileValues);
        }

        public void SetTile(RasterDefinition sourceRaster, float[] values)
        {
            _sourceRaster = sourceRaster;
            _values = values;
            _maxRow = sourceRaster.Rows - 1; // local rows and columns
            _maxCol = sourceRaster.Cols - 1;
            // -1 never matches a real row or column, so the first SetPixel after a tile change
            // always recomputes rather than returning the previous tile's cached result.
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

            // With neighbours, the blocks on the last row and column can be completed, so the
            // block raster keeps the full size. Without them it is one row and one column smaller.
            // For example, a 32x32 tile gives 32x32 with neighbours and 31x31 without.
            if (_mrRogers != null)
                return new RasterDefinition(renderBlockUpperLeft, _sourceRaster.CellSize, _sourceRaster.Rows, _sourceRaster.Cols);
            else
                return new RasterDefinition(renderBlockUpperLeft, _sourceRaster.CellSize, _sourceRaster.Rows - 1, _sourceRaster.Cols - 1);
        }

        /// <summary>Retrieves all four raster values corresponding to a render block position and compute their mean.</summary>
        /// <param name="rbRow"></param>
        /// <param name="rbCol"></param>
        /// <returns>The interpolated value is returned as E2.</returns>
        public bool SetPixel(int rbRow, int rbCol)
        {
            // Repeated calls for the same block return the cached result. If the contents of
            // _values change without a SetTile call, this cache goes stale.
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
                // Corner block: b is the right tile's first value in this row, c is the
                // lower-right tile's first value, and d is the bottom tile's value in the last
                // column. A missing neighbour yields -9999, which marks the block as no data.
                if (rbRow == _maxRow)
                {
                    if (_mrRogers != null)
                    {
                        // rbRow * Cols indexes the first column of row rbRow, so the neighbour
                        // tile must have the same column count as this one.
                        _b =
                            (_mrRogers.Right == null) ?
                                -9999.0f :
                                _mrRogers.Right.Data[rbRow * _sourceRaster.Cols];

                        _c =
                            (_mrRogers.LowerRight == null) ?
                                -9999.0f :
                                _mrRogers.LowerRight.Data[0];

                        _d =
                            (_mrRogers.Bottom == null) ?
                                -9999.0f :
                                _mrRogers.Bottom.Data[_maxCol];
                    }
                    else
                    {
                        // Without neighbours the corner block is flat at a.
                        _b = _a;
                        _c = _a;
                        _d = _a;
                    }
                }
                else
                {
                    if (_mrRogers != null)
                    {
                        // On the right edge, b and c are the right tile's first-column values in
                        // this row and the next.
                        _b =
                            (_mrRogers.Right == null) ?
                                -9999.0f :
                                _mrRogers.Right.Data[rbRow * _sourceRaster.Cols];

                        _c =
                            (_mrRogers.Right == null) ?
                                -9999.0f :
                                _mrRogers.Right.Data[(rbRow + 1) * _sourceRaster.Cols];
                    }
                    else
                    {
                        _b = _a;
                        _c = _a;
                    }
                    // d still comes from the next row of this tile.
                    _d = _values[_n + _sourceRaster.Cols];
                }
            }
            else if (rbRow == _maxRow)
            {
                if (_mrRogers != null)
                {
                    // On the bottom edge, c and d are the bottom tile's first-row values at
                    // columns rbCol + 1 and rbCol.
                    _c =
                        (_mrRogers.Bottom == null) ?
                            -9999.0f :
                            _mrRogers.Bottom.Data[rbCol + 1];

                    _d =
                        (_mrRogers.Bottom == null) ?
                            -9999.0f :
                            _mrRogers.Bottom.Data[rbCol];
                }
                else
                {
                    _c = _a;
                    _d = _a;
                }

                _b = _values[_n + 1];
            }
            else
            {
                _b = _values[_n + 1];
                _c = _values[_n + _sourceRaster.Cols + 1];
                _d = _values[_n + _sourceRaster.Cols];
            }

            // -9999 marks no data. One no-data corner invalidates the whole block, and _e2 keeps
            // its previous value.
            if (_a == -9999.0f || _b == -9999.0f || _c == -9999.0f || _d == -9999.0f)
            {
                _retnVal = false;
                return false;
            }
            else
            {
                // _e2 is half the sum, which is twice the mean, and Interpolate depends on this
                // scale. For example, corners 10, 12, 14 and 16 give _e2 = 26 and a centre value
                // of 13.
                _e2 = (_a + _b + _c + _d) * 0.5f;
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

            // The caller must keep rbRow < _maxRow and rbCol < _maxCol. Otherwise these reads wrap
            // into the next row or run past the end of the array.
            _a = _values[_n];
            _b = _values[_n + 1];
            _c = _values[_n + _sourceRaster.Cols + 1];
            _d = _values[_n + _sourceRaster.Cols];


            if (_a == -9999.0f || _b == -9999.0f || _c == -9999.0f || _d == -9999.0f)
            {
                _retnVal = false;
                return false;
            }
            else
            {
                _e2 = (_a + _b + _c + _d) * 0.5f;
                _retnVal = true;

                return true;
            }
        }

        /// <summary>Given the fractional coordinates, xfrac and yfrac along with the 2nd-order difference E2,
        /// compute the interpolated value.</summary>
        /// <param name="xfrac">Tile X fraction in region 0...1</param>
        /// <param name="yfrac">Tile Y fraction in region 0...1</param>
        /// <returns>Interpolated value.</returns>
        public float Interpolate(float xfrac, float yfrac)
        {
            //             ^
            //             |
            //    /c\      |      /b\
            //      |      |      |
            //    --+------+------+-->
            //      |      |      |
            //    \d/      |      \a/
            //             |

            float oneMinusYFrac = 1.0f - yfrac;

            // The diagonals split the block into four triangles that meet at the centre. Each
            // triangle is a plane through two corners and the centre value _e2 / 2. The corners
            // sit at fractions a (0,0), b (1,0), c (1,1) and d (0,1). Neighbouring planes agree on
            // shared edges, so ties may fall into either branch.
            if (xfrac > yfrac)	// Triangle TOP and RIGHT
            {
                if (xfrac < oneMinusYFrac)   //  TOP
                {
                    //  (0...1, 0...1+1)

                    float b = _b - _a;
                    float c = _e2 - (_a + _b);
                    return _a + (b * xfrac) + (c * yfrac);
                }
                else // RIGHT
                {
                    float d = _e2 - (_b + _c);
                    float f = _c - _b;
                    return _b + (d * (1.0f - xfrac)) + (f * yfrac);
                }
            }
            else // Triangle BOTTOM and LEFT
            {
                if (xfrac > oneMinusYFrac)   // BOTTOM
                {
                    // 0...1+1, 0...1
                    float g = _c - _d;
                    float h = _e2 - (_c + _d);
                    return _d + (g * xfrac) + (h * oneMinusYFrac);
                }
                else // LEFT
                {
                    float i = _e2 - (_d + _a);
                    float l = _d - _a;
                    return _a + (i * xfrac) + (l * yfrac);
                }
            }
        }
    }
}
