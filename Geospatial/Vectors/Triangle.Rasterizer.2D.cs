/*
 * Scan-converts a triangle into raster cells and calls the action with the flat index (row * Cols
 * + column) of each cell whose center falls between its edges. The vertices are sorted by Y and
 * the rows from the top vertex down to the bottom one are clipped to the raster. Each row is then
 * bounded by edge A-C on one side and by B-C or A-B on the other, and these X crossings move by
 * one cell height per row.
 */
using System;
using Geospatial.Rasters;
using PM = Utility.MathHelpers;

namespace Geospatial.Vectors
{
    /// <summary>
    /// Triangle 
    /// </summary>
    public readonly partial struct Triangle : ITriangle<Vectors.Point>
    {
        public void Rasterize( RasterDefinition raster, Action<int> fillCellAction )
        {
            Rasterize( raster, PointA, PointB, PointC, fillCellAction );
        }

        public static void Rasterize( RasterDefinition raster, Point p0, Point p1, Point p2, Action<int> fillCellAction )
        {
            if ( IsColinear( p0, p1, p2 ) ) return;

            Point.SortByY( ref p0, ref p1, ref p2 ); // Sort low to high.

            int MaxR;
            // Row indices grow downward, so the top vertex p2 gives the first row. If p2 is above
            // the raster the scan starts at row 0; otherwise it moves down a row when p2 sits
            // below that row's center.
            if ( p2.Y > raster.MaxY ) MaxR = 0;
            else
            {
                MaxR = raster.Row( p2.Y );
                if ( p2.Y < raster.CellCenterY( MaxR ) ) ++MaxR;
            }

            int MinR;
            // The bottom vertex gives the last row: Rows - 1 when p0 is below the raster, one row
            // up when p0 lies above that row's center.
            if ( p0.Y < raster.MinY ) MinR = raster.Rows - 1;
            else
            {
                MinR = raster.Row( p0.Y );
                if ( p0.Y > raster.CellCenterY( MinR ) ) --MinR;
            }

            // No row center lies between the lowest and highest vertex (for example a sliver
            // between two centers), so nothing is filled.
            if ( MaxR > MinR ) return;

            double dA_to_C = ( p2.X - p0.X ) / ( p2.Y - p0.Y );
            double dB_to_C = ( p2.X - p1.X ) / ( p2.Y - p1.Y );
            double dA_to_B = ( p1.X - p0.X ) / ( p1.Y - p0.Y );

            // Moving one row down lowers y by CellSize, so each edge's X crossing shifts by its
            // inverse slope times CellSize.
            double dAC = dA_to_C * raster.CellSize;
            double dBC = dB_to_C * raster.CellSize;
            double dAB = dA_to_B * raster.CellSize;

            double y = raster.CellCenterY( MaxR );

            double C_loc = p2.X + dA_to_C * ( y - p2.Y );
            double BC_loc = p2.X + dB_to_C * ( y - p2.Y );
            double AB_loc = p1.X + dA_to_B * ( y - p1.Y );

            // Walk up the Y Direction:
            for ( int r = MaxR; r <= MinR; ++r )
            {
                int c1, c2;
                int start = r * raster.Cols;

                double x1 = C_loc;

                double x2;
                // Above the middle vertex the other boundary is B-C, below it A-B. A horizontal
                // A-B edge makes AB_loc NaN, and B-C is used instead.
                if ( y > p1.Y || double.IsNaN( AB_loc ) ) x2 = BC_loc; else x2 = AB_loc;

                PM.SwapIfLarger( ref x1, ref x2 );

                // Round both ends inward: x1 moves up to the first cell center at or right of it,
                // and x2 down to the last center at or left of it.
                c1 = raster.Col( x1 );
                if ( raster.CellCenterX( c1 ) < x1 ) ++c1;

                c2 = raster.Col( x2 );
                if ( raster.CellCenterX( c2 ) > x2 ) --c2;

                if ( !( c2 < 0 || c1 >= raster.Cols ) )
                {
                    if ( c1 < 0 ) c1 = 0;
                    if ( c2 >= raster.Cols ) c2 = raster.Cols - 1;

                    for ( int c = c1; c <= c2; ++c )
                    {
                        fillCellAction( start + c );
                    }
                }

                y -= raster.CellSize;
                C_loc -= dAC;
                BC_loc -= dBC;
                AB_loc -= dAB;
            }
        }

    }
}
