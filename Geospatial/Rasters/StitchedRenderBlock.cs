/*
 * Computes, for one cell of a tile, the four corner values a, b, c, d and their sum halved (_e2).
 * It then interpolates inside the cell over four triangles and can emit 3D edge segments for edges
 * flagged in a per-cell mask. Callers call SetTile once per tile, with the tile values, a
 * perimeter array for the column to the right and the row below, the mask and an optional stitch
 * list. They then call SetRowCol per cell, followed by Interpolate or the Point methods, which
 * read the corner values left by the last SetRowCol that returned true. All arrays and the list
 * belong to the caller, and stitches are only appended.
 */
using System;
using System.Collections.Generic;

using Geospatial.Rasters;
using Geospatial.Vectors;

using Utility;

using Math = System.Math;

namespace Geospatial.Rasters
{
    public class StitchedRenderBlock
    {
        private RasterDefinition _tile;
        private float[] _tileValues;
        private float[] _perimeterValues;
        private byte[] _mask;
        private List<Segment3D> _stitches;

        public List<Segment3D> Stitches => _stitches;

        private int _maxRow;
        private int _maxCol;

        /// <summary>
        /// Bit flags, one mask byte per tile cell. DATABYTE must be set for the cell to be used,
        /// and each edge bit asks for a segment along that side; for example 1|4|16 = 21 means data
        /// with right and top segments.
        /// </summary>
        public const byte NODATABYTE = 0;   // 00000000
        public const byte DATABYTE = 1;     // 00000001
        public const byte BOTTOM = 2;       // 00000010
        public const byte RIGHT = 4;        // 00000100
        public const byte LEFT = 8;         // 00001000
        public const byte TOP = 16;         // 00010000

        private float _a;

        private float _b;

        private float _c;

        private float _d;

        private float _e2;

        /// <summary>
        /// SetRowCol expects this perimeter layout: entries 0 to Rows-1 are the column just right
        /// of the tile, by row. Entries from Rows on are the row just below it, by column, with
        /// index Rows+Cols used at the lower-right corner, so at least Rows+Cols+1 values are
        /// needed.
        /// </summary>
        public void SetTile(RasterDefinition tile, float[] tileValues, float[] perimeterValues, byte[] mask, List<Segment3D> stitches)
        {
            _tile = tile;
            _tileValues = tileValues;
            _perimeterValues = perimeterValues;
            _mask = mask;
            _stitches = stitches;

            _maxRow = tile.Rows - 1;
            _maxCol = tile.Cols - 1;
        }


        /// <summary>
        /// Returns false without touching the stored corner values when the cell's DATABYTE bit is
        /// clear. Otherwise a is this cell, b the cell to its right, c the one below-right and d
        /// the one below; any of these that fall outside the tile come from the perimeter array.
        /// </summary>
        public bool SetRowCol(int rbRow, int rbCol)
        {
            // The four current values correspond to the render block, which is the pixel coordinates of the lower-right corner.
            // The render block registered raster has one less row and col than _sourceRaster.

            int n = rbCol + rbRow * _tile.Cols;
            byte mymask = _mask[n];

            if ((mymask & DATABYTE) != 0)
            {
                _a = _tileValues[n];

                // For a 4 by 4 tile, cell (3,3) takes b, c and d from perimeter entries 3, 8 and
                // 7. Cell (1,3) takes b and c from entries 1 and 2 and d from tile index 11. Cell
                // (3,1) takes b from tile index 14 and c and d from entries 6 and 5.
                if (rbCol == _maxCol)
                {
                    if (rbRow == _maxRow)
                    {
                        _b = _perimeterValues[rbRow];
                        _c = _perimeterValues[rbCol + _tile.Rows + 1];
                        _d = _perimeterValues[rbCol + _tile.Rows];
                    }
                    else
                    {
                        _b = _perimeterValues[rbRow];
                        _c = _perimeterValues[rbRow + 1];
                        _d = _tileValues[n + _tile.Cols];
                    }
                }
                else if (rbRow == _maxRow)
                {
                    _b = _tileValues[n + 1];
                    _c = _perimeterValues[rbCol + _tile.Rows + 1];
                    _d = _perimeterValues[rbCol + _tile.Rows];
                }
                else
                {
                    _b = _tileValues[n + 1];
                    _c = _tileValues[n + _tile.Cols + 1];
                    _d = _tileValues[n + _tile.Cols];
                }

                // _e2 is the corner sum halved, which is twice the mean: corners 10, 10, 10, 10
                // give 20, and PointE halves it back to 10.
                _e2 = (_a + _b + _c + _d) * 0.5f;

                // xx only counts edge bits so that nothing is added when none are set. The
                // segments run around the cell as D to A, A to B, B to C and C to D, with z taken
                // from the corner values just read.
                if (_stitches != null)
                {
                    int xx = 0;

                    if ((mymask & LEFT) != 0)
                        xx++;

                    if ((mymask & TOP) != 0)
                        xx++;

                    if ((mymask & RIGHT) != 0)
                        xx++;

                    if ((mymask & BOTTOM) != 0)
                        xx++;
                    
                    if (xx > 0)
                    {
                        if ((mymask & LEFT) != 0)
                        {
                            _stitches.Add(new Segment3D(PointD(rbRow, rbCol), PointA(rbRow, rbCol)));
                        }

                        if ((mymask & TOP) != 0)
                        {
                            _stitches.Add(new Segment3D(PointA(rbRow, rbCol), PointB(rbRow, rbCol)));
                        }

                        if ((mymask & RIGHT) != 0)
                        {
                            _stitches.Add(new Segment3D(PointB(rbRow, rbCol), PointC(rbRow, rbCol)));
                        }

                        if ((mymask & BOTTOM) != 0)
                        {
                            _stitches.Add(new Segment3D(PointC(rbRow, rbCol), PointD(rbRow, rbCol)));
                        }

                    }
                }


                return true;
            }
            else
            {
                return false;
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

            // The diagonals xfrac = yfrac and xfrac = 1 - yfrac split the cell into four triangles
            // that meet at its centre. Tracing the corners, (0,0) gives a, (1,0) gives b, (1,1)
            // gives c and (0,1) gives d, so xfrac runs toward b and yfrac toward d.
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
                    // At the centre (0.5, 0.5) neither strict test holds, so this branch runs. It
                    // returns a + 0.5·(e2 - d - a) + 0.5·(d - a) = 0.5·e2, the mean of the four
                    // corners.
                    float i = _e2 - (_d + _a);
                    float l = _d - _a;
                    return _a + (i * xfrac) + (l * yfrac);
                }
            }
        }

        /// <summary>
        /// Corner points of the cell at (rbrow, rbcol) in tile coordinates, with z from the last
        /// SetRowCol that returned true. A sits at min x and max y, B at max x and max y, C at max
        /// x and min y, and D at min x and min y, matching Interpolate's corner order.
        /// </summary>
        public Point3D PointA(int rbrow, int rbcol) => new Point3D(_tile.CellMinX(rbcol), _tile.CellMaxY(rbrow), _a);
        public Point3D PointB(int rbrow, int rbcol) => new Point3D(_tile.CellMaxX(rbcol), _tile.CellMaxY(rbrow), _b);
        public Point3D PointC(int rbrow, int rbcol) => new Point3D(_tile.CellMaxX(rbcol), _tile.CellMinY(rbrow), _c);
        public Point3D PointD(int rbrow, int rbcol) => new Point3D(_tile.CellMinX(rbcol), _tile.CellMinY(rbrow), _d);
        /// <summary>
        /// E is the cell centre at height _e2 * 0.5, which is the corner mean.
        /// </summary>
        public Point3D PointE(int rbrow, int rbcol) => new Point3D(_tile.CellCenterX(rbcol), _tile.CellCenterY(rbrow), _e2 * 0.5);
    }
}
