/*
 * Gives a renderer fast access to the 2x2 block of byte values around one pixel of a tile and
 * interpolates within that block. A SetPixel variant loads corners a, b, c and d and their halved
 * sum; Interpolate then reads those cached values, so it must follow a successful SetPixel. On the
 * last row or column, missing corners come from neighbour tiles when they are given, or repeat a
 * otherwise. Any corner equal to the no-data value, 0, makes the pixel unusable.
 */
using System;
using Geospatial.Vectors;

namespace Geospatial.Rasters
{
    public struct RenderBlockB
    {
        #region PrivateMembers
        private RasterDefinition _sourceRaster;
        private Memory<byte> _values;
        /// <summary>
        /// The last valid row and column of the source tile, used to detect the perimeter.
        /// </summary>
        private int _maxRow;
        private int _maxCol;
        #endregion

        public int CurrentRow;
        public int CurrentCol;

        // This is the data structure that's used to pass around information
        // from the Renderer (which calls FetchData on a DataFetcher)
        // This structure provides fast access to four values:
        //  1) a's value.
        //  2) b's value.
        //  3) c's value
        //  4) d's value

        //      a  b
        //      d  c


        private int _n; // n is the index to the upper left spot 

        /// <summary>
        /// Result of the last computed pixel, returned again when SetPixel gets the same row and
        /// column.
        /// </summary>
        public bool PriorReturnValue;

        // Representative float arguments are 32bit precision
        private float _a, _b, _c, _d, _e2;
        /// <summary>
        /// Neighbour tiles; this is null when the block was built from a single tile, in which case
        /// edge corners repeat a.
        /// </summary>
        private readonly TileWithNeighbors<byte>? _mrRogers;
        /// <summary>
        /// Compared as a float against every corner. All constructors set it to 0, so a zero byte
        /// counts as no-data.
        /// </summary>
        private readonly float _noDataValue;

        public RenderBlockB(TileWithNeighbors<byte>  neighborInfo) : this(neighborInfo.Center)
        {
            _mrRogers = neighborInfo;
        }

        public RenderBlockB(RasterData<byte> rd) : this(rd.RasterDefinition, rd.Data)
        {
        }

        public RenderBlockB(RasterDefinition tile, Memory<byte> tileValues)
        {
            // Clears every field, including _mrRogers, before the readonly no-data value is set
            // and SetTile fills in the rest.
            this = default;
            _noDataValue = 0;
            SetTile(tile, tileValues);
        }


        public void SetTile(RasterDefinition sourceRaster, Memory<byte> values)
        {
            _sourceRaster = sourceRaster;
            _values = values;
            _maxRow = sourceRaster.Rows - 1;
            _maxCol = sourceRaster.Cols - 1;
            // Row and column -1 can never match a real pixel, so the next SetPixel cannot return a
            // stale cached result.
            CurrentRow = -1;
            CurrentCol = -1;
            _n = -1;
        }

        public RasterDefinition GetRenderBlockRasterDefinition()
        {
            // Half a source cell: with CellSize 10, the upper-left moves by 5 and -5.
            var inc = 0.5 * _sourceRaster.CellSize;
            var upperLeft = _sourceRaster.Extent.UpperLeft.Translate(inc, -inc);

            if (_mrRogers != null)
            {
                // With neighbours, every source pixel, including those on the last row and column,
                // can be the upper-left corner of a block, so the size stays Rows by Cols.
                return new RasterDefinition(upperLeft, _sourceRaster.CellSize, _sourceRaster.Rows, _sourceRaster.Cols);
            }
            // Without neighbours, the definition drops the last row and column: a 256 by 256 tile
            // gives 255 by 255.
            return new RasterDefinition(upperLeft, _sourceRaster.CellSize, _sourceRaster.Rows - 1, _sourceRaster.Cols - 1);
        }

        public bool SetPixel(int rbRow, int rbCol)
        {
            // I don't think we need to verify that the row/col are indeed valid
            // Nevertheless, we do a cheap comparison...just to avoid doing a bunch of calcs
            if (rbRow == CurrentRow && rbCol == CurrentCol)
            {
                return PriorReturnValue;
            }

            CurrentRow = rbRow;
            CurrentCol = rbCol;
            // Row-major index of corner a: with 256 columns, row 2, column 3 gives 515. Corner b
            // is the next value, d is the value one row below a, and c is the value below b.
            _n = CurrentCol + CurrentRow * _sourceRaster.Cols;

            var span = _values.Span;
            _a = span[_n];
            // On the last column, b and c are read from the Right neighbour's first column, at
            // this row and the next, using this tile's column count as its width.
            if (rbCol == _maxCol)
            {
                if (rbRow == _maxRow)
                {
                    // At the bottom-right corner, b, c and d come from three neighbours; an absent
                    // neighbour yields no-data and so makes the pixel invalid.
                    if (_mrRogers != null)
                    {
                        _b = _mrRogers.Right == null ? _noDataValue : _mrRogers.Right.Data.Span[(rbRow * _sourceRaster.Cols)];
                        _c = _mrRogers.LowerRight == null ? _noDataValue : _mrRogers.LowerRight.Data.Span[0];
                        _d = _mrRogers.Bottom == null ? _noDataValue : _mrRogers.Bottom.Data.Span[_maxCol];
                    }
                    else
                    {
                        _b = _a;
                        _c = _a;
                        _d = _a;
                    }
                }
                else
                {
                    if (_mrRogers != null)
                    {
                        if (_mrRogers.Right == null)
                        {
                            _b = _noDataValue;
                            _c = _noDataValue;
                        }
                        else
                        {
                            var span1 = _mrRogers.Right.Data.Span;
                            _b = span1[rbRow * _sourceRaster.Cols];
                            _c = span1[(rbRow + 1) * _sourceRaster.Cols];
                        }
                    }
                    else
                    {
                        _b = _a;
                        _c = _a;
                    }
                    _d = span[_n + _sourceRaster.Cols];
                }
            }
            else if (rbRow == _maxRow) // We can't be on the maximum column at this point
            {
                // On the last row, c and d come from the first row of the Bottom neighbour, at
                // this column and the next.
                if (_mrRogers != null)
                {
                    if (_mrRogers.Bottom == null)
                    {
                        _c = _noDataValue;
                        _d = _noDataValue;
                    }
                    else
                    {
                        var span1 = _mrRogers.Bottom.Data.Span;
                        _d = span1[rbCol];
                        _c = span1[rbCol + 1];
                    }
                }
                else
                {
                    _c = _a;
                    _d = _a;
                }

                _b = span[_n + 1];
            }
            else // We know we aren't on any perimeter edge
            {
                _b = span[_n + 1];
                _c = span[_n + _sourceRaster.Cols + 1];
                _d = span[_n + _sourceRaster.Cols];
            }

            // A single no-data corner rejects the pixel and leaves _e2 holding the previous valid
            // pixel's value.
            if (_a == _noDataValue || _b == _noDataValue || _c == _noDataValue || _d == _noDataValue)
            {
                PriorReturnValue = false;
                return false;
            }
            // _e2 is twice the mean of the four corners: 10, 20, 30 and 40 give 50.
            _e2 = (_a + _b + _c + _d) / 2.0f;
            PriorReturnValue = true;
            return true;
        }

        /// <summary>
        /// Loads corners the same way as SetPixel but without the same-pixel shortcut, so it always
        /// recomputes. A negative index, as after SetTile, returns false without touching
        /// PriorReturnValue.
        /// </summary>
        public bool SetPixel_SkipPrior(int rbRow, int rbCol)
        {
            CurrentRow = rbRow;
            CurrentCol = rbCol;

            _n = CurrentCol + CurrentRow * _sourceRaster.Cols;
            if (_n < 0)
            {
                return false;
            }

            var span = _values.Span;
            _a = span[_n];
            if (rbCol == _maxCol)
            {
                if (rbRow == _maxRow)
                {
                    if (_mrRogers != null)
                    {
                        _b = _mrRogers.Right == null ? _noDataValue : _mrRogers.Right.Data.Span[(rbRow * _sourceRaster.Cols)];
                        _c = _mrRogers.LowerRight == null ? _noDataValue : _mrRogers.LowerRight.Data.Span[0];
                        _d = _mrRogers.Bottom == null ? _noDataValue : _mrRogers.Bottom.Data.Span[_maxCol];
                    }
                    else
                    {
                        _b = _a;
                        _c = _a;
                        _d = _a;
                    }
                }
                else
                {
                    if (_mrRogers != null)
                    {
                        if (_mrRogers.Right == null)
                        {
                            _b = _noDataValue;
                            _c = _noDataValue;
                        }
                        else
                        {
                            var span1 = _mrRogers.Right.Data.Span;
                            _b = span1[rbRow * _sourceRaster.Cols];
                            _c = span1[(rbRow + 1) * _sourceRaster.Cols];
                        }
                    }
                    else
                    {
                        _b = _a;
                        _c = _a;
                    }

                    _d = span[_n + _sourceRaster.Cols];
                }
            }
            else if (rbRow == _maxRow) // We can't be on the maximum column at this point
            {
                if (_mrRogers != null)
                {
                    if (_mrRogers.Bottom == null)
                    {
                        _c = _noDataValue;
                        _d = _noDataValue;
                    }
                    else
                    {
                        var span1 = _mrRogers.Bottom.Data.Span;
                        _d = span1[rbCol];
                        _c = span1[rbCol + 1];
                    }
                }
                else
                {
                    _c = _a;
                    _d = _a;
                }

                _b = span[_n + 1];
            }
            else // We know we aren't on any perimeter edge
            {
                _b = span[_n + 1];
                _c = span[_n + _sourceRaster.Cols + 1];
                _d = span[_n + _sourceRaster.Cols];
            }
            if (_a == _noDataValue || _b == _noDataValue || _c == _noDataValue || _d == _noDataValue)
            {
                PriorReturnValue = false;
                return false;
            }
            _e2 = (_a + _b + _c + _d) / 2.0f;
            PriorReturnValue = true;
            return true;

        }

        /// <summary>
        /// Reads all four corners from this tile only, so callers must stay off the last row and
        /// column. On the last column, b and c would be taken from the start of the next row; on
        /// the last row, the reads run past the buffer.
        /// </summary>
        public bool SetPixel_NoPerimeterCheck(int rbRow, int rbCol)
        {
            // We do a cheap comparison to avoid running through all the calculations again
            // as well as avoiding expensive (array look up) calculations as well
            if (rbRow == CurrentRow && rbCol == CurrentCol)
            {
                return PriorReturnValue;
            }

            CurrentRow = rbRow;
            CurrentCol = rbCol;

            _n = CurrentCol + CurrentRow * _sourceRaster.Cols;

            var span = _values.Span;
            _a = span[_n];
            _b = span[_n + 1];
            _c = span[_n + _sourceRaster.Cols + 1];
            _d = span[_n + _sourceRaster.Cols];

            if (_a == _noDataValue || _b == _noDataValue || _c == _noDataValue || _d == _noDataValue)
            {
                PriorReturnValue = false;
                return false;
            }
            _e2 = (_a + _b + _c + _d) / 2;
            PriorReturnValue = true;
            return true;
        }

        /// <summary>
        /// Uses the corners and _e2 cached by the last successful SetPixel. The fractions map (0,0)
        /// to a, (1,0) to b, (1,1) to c and (0,1) to d. The diagonals split the cell into four
        /// triangles, each interpolated on a plane through its two edge corners and the centre
        /// value _e2/2, and the result is truncated to a byte.
        /// </summary>
        public byte Interpolate(float xfrac, float yfrac)
        {
            // There's four isoceles right triangles we can look at for a cell

            // a b
            // d c

            // In a specfic foursome, we have

            //  a(--------)b
            //  |(h)     /|
            //  |  \    / |
            //  |   \  / i|
            //  | g  \/   |
            //  |    /\   |
            //  |   /  \j |
            //  |  /    \ |
            //  d(--------)c

            var one_minus_yfrac = 1 - yfrac;

            float slope, yIntercept, y;

            if (xfrac > yfrac)
            {
                // Above both diagonals: the triangle on edge a-b. With corners 10, 20, 30 and 40
                // and xfrac 0.5, yfrac 0.25, slope 10 and intercept 20 give 10+5+5 = 20.
                if (xfrac < one_minus_yfrac)
                {
                    slope = _b - _a;
                    yIntercept = _e2 - (_a + _b);
                    y = _a + slope * xfrac + yIntercept * yfrac;
                    return (byte)y;
                }
                // Right of both diagonals: the triangle on edge b-c, which reaches b at xfrac 1,
                // yfrac 0 and c at yfrac 1.
                var b1 = _e2 - (_b + _c);
                var slope1 = _c - _b;
                var calc = _b + b1 * (1 - xfrac) + slope1 * yfrac;
                return (byte)calc;
            }
            // Below both diagonals: the triangle on edge d-c.
            if (xfrac > one_minus_yfrac)
            {
                var slope1 = _c - _d;
                var b1 = _e2 - (_c + _d);
                var calc = _d + slope1 * xfrac + b1 * one_minus_yfrac;
                return (byte)calc;
            }
            // Remaining case: the triangle on edge a-d.
            var y1Int = _e2 - (_d + _a);
            var slope2 = _d - _a;
            y = _a + y1Int * xfrac + slope2 * yfrac;
            return (byte)y;
        }

    }
}
