/*
 * Barycentric rasterizers: one passes each covered cell's index and its three weights to a
 * callback, one writes a linearly interpolated Single into a flat buffer, and one fills partially
 * covered pixels row by row. The first two clip the triangle's bounding box to the raster and use
 * BarycentricData to get each vertex weight at the first cell center. They then update the weights
 * by fixed steps per column and per row instead of recomputing them. GetBary and BaryDelta supply
 * the edge-function setup used by RasterizeInternalBarycentricDeltas.
 */
using System;
using System.Linq;
using Geospatial.Rasters;
using PM = Utility.MathHelpers;

namespace Geospatial.Vectors
{
    /// <summary>
    /// Triangle 
    /// </summary>
    public readonly partial struct Triangle : ITriangle<Vectors.Point>
    {
        /// <summary>
        /// One edge's line function a*x + b*y + c: its value at a start point and how much it
        /// changes per unit step in X and in Y.
        /// </summary>
        private struct BaryDelta
        {
            /// <summary>
            /// RasterizeInternalBarycentricDeltas also advances this value row by row.
            /// </summary>
            public double StartValue; // Also called origin but have some conflicts...
            public double DeltaX;
            public double DeltaY;
        }

        /// <summary>
        /// Builds the line function through v0 and v1. a and b are its X and Y gradients, and c
        /// makes it zero at both points. Example: v0 (0,0) and v1 (1,0) give a 0, b 1, c 0, so the
        /// value at origin (0.5, 2) is 2; its sign tells which side of the edge the origin lies on.
        /// </summary>
        private static BaryDelta GetBary(Point v0, Point v1, Point origin)
        {
            BaryDelta baryDelta;

            double a = v0.Y - v1.Y;
            double b = v1.X - v0.X;
            double c = v0.X * v1.Y - v0.Y * v1.X;

            baryDelta.DeltaX = a;
            baryDelta.DeltaY = b;
            baryDelta.StartValue = a * origin.X + b * origin.Y + c;

            return baryDelta;
        }


        /// <summary>
        /// Same line function built from the X and Y of 3D vertices; Z plays no part.
        /// </summary>
        private static BaryDelta GetBary( Point3D v0, Point3D v1, Point origin )
        {
            BaryDelta baryDelta;

            double a = v0.Y - v1.Y;
            double b = v1.X - v0.X;
            double c = v0.X * v1.Y - v0.Y * v1.X;

            baryDelta.DeltaX = a;
            baryDelta.DeltaY = b;
            baryDelta.StartValue = a * origin.X + b * origin.Y + c;

            return baryDelta;
        }

        #region Old Rasterizer Method

        /// <summary>
        /// Forwards the stored vertices to the static weights rasterizer.
        /// </summary>
        public void Rasterize( RasterDefinition raster, Action<int, BarycentricWeights> fillCellAction )
        {
            Rasterize( raster, PointA, PointB, PointC, fillCellAction );
        }

        public static void Rasterize( RasterDefinition raster, Point p0, Point p1, Point p2, Action<int, BarycentricWeights> fillCellAction )
        {
            // These two tests catch only shared-X or shared-Y vertices; other flat triangles are
            // stopped by the dp_cross check below.
            if ( p0.Y == p1.Y && p1.Y == p2.Y ) return; // Colinear - Infinitely tall trig
            if ( p0.X == p1.X && p1.X == p2.X ) return; // Colinear - Infinitely thin

            double p0Right, p0Left;  // Left and Right
            double p0Top, p0Bottom; // Top and bottom

            // Compute the left and right pixel indices:
            PM.MaxMin3( p0.X, p1.X, p2.X, out p0Right, out p0Left );
            // The bounding box misses the raster, so there is nothing to fill.
            if ( p0Right < raster.MinX ) return;
            if ( p0Left > raster.MaxX ) return;

            // Compute the top and bottom pixel indices:
            PM.MaxMin3( p0.Y, p1.Y, p2.Y, out p0Top, out p0Bottom );
            if ( p0Bottom > raster.MaxY ) return;
            if ( p0Top < raster.MinY ) return;

            // Find the pixel min and max column indices.
            int MinC, MaxC;
            // Clamp the box to the raster and turn it into column and row bounds. MinR is the top
            // row because row 0 is at MaxY.
            if ( p0Left < raster.MinX ) MinC = 0;
            else MinC = raster.Col( p0Left );

            if ( p0Right > raster.MaxX ) MaxC = raster.Cols - 1;
            else MaxC = raster.Col( p0Right );

            // Find the pixel min and max row indices.
            int MinR, MaxR;
            if ( p0Top > raster.MaxY ) MinR = 0;
            else MinR = raster.Row( p0Top );

            if ( p0Bottom < raster.MinY ) MaxR = raster.Rows - 1;
            else MaxR = raster.Row( p0Bottom );

            // Center of the top-left cell of the clipped box; all weights are first evaluated
            // here.
            double xoriginLocation = raster.CellCenterX( MinC );
            double yoriginLocation = raster.CellCenterY( MinR );

            // Store the apex vectors
            double e_apex2 = p1.X - p0.X;
            double e_apex3 = p1.Y - p0.Y;
            double n_apex2 = p2.X - p0.X;
            double n_apex3 = p2.Y - p0.Y;

            // Cross product of edges p0->p1 and p0->p2, which is twice the signed area; its sign
            // follows the vertex winding and it divides every gradient.
            double dp_cross = e_apex2 * n_apex3 - e_apex3 * n_apex2;
            if ( dp_cross == 0.0 ) return; // Triangle is a line

            // The offset pair picks which weight the next BarycentricData tracks: (1,0) gives p1's
            // weight and (0,1) gives p2's. (-1,-1) gives the negated sum of both gradients, which
            // is p0's gradient because the three weights add to 1.
            double offsetPoint0 = -1.0;
            double offsetPoint1 = -1.0;

            // DX and DY:
            BarycentricData dx = new
                BarycentricData(
                ( e_apex3 * offsetPoint1 - offsetPoint0 * n_apex3 ), // -dy
                -( e_apex2 * offsetPoint1 - offsetPoint0 * n_apex2 ), // -dx
                dp_cross,
                p0.X - xoriginLocation,
                p0.Y - yoriginLocation,
                raster.CellSize );

            offsetPoint0 = 1.0;
            offsetPoint1 = 0.0;
            BarycentricData dx2 = new
                 BarycentricData(
                 ( e_apex3 * offsetPoint1 - offsetPoint0 * n_apex3 ), // -dy
                 -( e_apex2 * offsetPoint1 - offsetPoint0 * n_apex2 ), // -dx
                 dp_cross,
                 p1.X - xoriginLocation,
                 p1.Y - yoriginLocation,
                 raster.CellSize );

            offsetPoint0 = 0.0;
            offsetPoint1 = 1.0;
            BarycentricData dx3 = new
                 BarycentricData(
                 ( e_apex3 * offsetPoint1 - offsetPoint0 * n_apex3 ), // -dy
                 -( e_apex2 * offsetPoint1 - offsetPoint0 * n_apex2 ), // -dx
                 dp_cross,
                 p2.X - xoriginLocation,
                 p2.Y - yoriginLocation,
                 raster.CellSize );

            // Weights at the first cell center. Each row starts from these, and each column adds
            // dw_col.
            double w0_row = dx.originW;
            double w1_row = dx2.originW;
            double w2_row = dx3.originW;

            // Walk the rows:
            for ( int r = MinR; r <= MaxR; ++r )
            {
                double w0 = w0_row;
                double w1 = w1_row;
                double w2 = w2_row;
                int index = r * raster.Cols + MinC;

                for ( int c = MinC; c <= MaxC; ++c )
                {
                    // A cell is accepted when all three weights are at least a tiny negative
                    // amount, so centers lying exactly on an edge survive rounding in the running
                    // sums.
                    if ( w0 > -0.000000001 && w1 > -0.000000001 && w2 > -0.000000001 ) // Need slightly larger ball near origin...
                    {
                        fillCellAction( index, new BarycentricWeights( w0, w1, w2 ) ); // The weights...
                    }

                    ++index;
                    w0 += dx.dw_col;
                    w1 += dx2.dw_col;
                    w2 += dx3.dw_col;
                }

                // Rows advance downward, so y drops one cell and each weight moves against its Y
                // gradient.
                w0_row -= dx.dw_row;
                w1_row -= dx2.dw_row;
                w2_row -= dx3.dw_row;
            }

        }


        public void Rasterize( RasterDefinition raster, Single[] buffer, Single za, Single zb, Single zc )
        {
            Rasterize( raster, buffer, PointA, PointB, PointC, za, zb, zc );
        }

        /// <summary>
        /// Same walk as the weights overload, but it writes w0*za + w1*zb + w2*zc as a Single into
        /// buffer at each covered index. buffer must reach index Rows * Cols - 1 for the rows
        /// covered. Cells outside the triangle keep their previous contents.
        /// </summary>
        public static void Rasterize( RasterDefinition raster, Single[] buffer, Point p0, Point p1, Point p2, Single za, Single zb, Single zc )
        {
            if ( p0.Y == p1.Y && p1.Y == p2.Y ) return; // Colinear - Infinitely tall trig
            if ( p0.X == p1.X && p1.X == p2.X ) return; // Colinear - Infinitely thin

            double p0Right, p0Left;  // Left and Right
            double p0Top, p0Bottom; // Top and bottom

            // Compute the left and right pixel indices:
            PM.MaxMin3( p0.X, p1.X, p2.X, out p0Right, out p0Left );
            if ( p0Right < raster.MinX ) return;
            if ( p0Left > raster.MaxX ) return;

            // Compute the top and bottom pixel indices:
            PM.MaxMin3( p0.Y, p1.Y, p2.Y, out p0Top, out p0Bottom );
            if ( p0Bottom > raster.MaxY ) return;
            if ( p0Top < raster.MinY ) return;

            // Find the pixel min and max column indices.
            int MinC, MaxC;
            if ( p0Left < raster.MinX ) MinC = 0;
            else MinC = raster.Col( p0Left );

            if ( p0Right > raster.MaxX ) MaxC = raster.Cols - 1;
            else MaxC = raster.Col( p0Right );

            // Find the pixel min and max row indices.
            int MinR, MaxR;
            if ( p0Top > raster.MaxY ) MinR = 0;
            else MinR = raster.Row( p0Top );

            if ( p0Bottom < raster.MinY ) MaxR = raster.Rows - 1;
            else MaxR = raster.Row( p0Bottom );

            double xoriginLocation = raster.CellCenterX( MinC );
            double yoriginLocation = raster.CellCenterY( MinR );

            // Store the apex vectors
            double e_apex2 = p1.X - p0.X;
            double e_apex3 = p1.Y - p0.Y;
            double n_apex2 = p2.X - p0.X;
            double n_apex3 = p2.Y - p0.Y;

            double dp_cross = e_apex2 * n_apex3 - e_apex3 * n_apex2;
            if ( dp_cross == 0.0 ) return; // Triangle is a line

            double offsetPoint0 = -1.0;
            double offsetPoint1 = -1.0;

            // DX and DY:
            BarycentricData dx = new
                BarycentricData(
                ( e_apex3 * offsetPoint1 - offsetPoint0 * n_apex3 ), // -dy
                -( e_apex2 * offsetPoint1 - offsetPoint0 * n_apex2 ), // -dx
                dp_cross,
                p0.X - xoriginLocation,
                p0.Y - yoriginLocation,
                raster.CellSize );

            offsetPoint0 = 1.0;
            offsetPoint1 = 0.0;
            BarycentricData dx2 = new
                 BarycentricData(
                 ( e_apex3 * offsetPoint1 - offsetPoint0 * n_apex3 ), // -dy
                 -( e_apex2 * offsetPoint1 - offsetPoint0 * n_apex2 ), // -dx
                 dp_cross,
                 p1.X - xoriginLocation,
                 p1.Y - yoriginLocation,
                 raster.CellSize );

            offsetPoint0 = 0.0;
            offsetPoint1 = 1.0;
            BarycentricData dx3 = new
                 BarycentricData(
                 ( e_apex3 * offsetPoint1 - offsetPoint0 * n_apex3 ), // -dy
                 -( e_apex2 * offsetPoint1 - offsetPoint0 * n_apex2 ), // -dx
                 dp_cross,
                 p2.X - xoriginLocation,
                 p2.Y - yoriginLocation,
                 raster.CellSize );

            double w0_row = dx.originW;
            double w1_row = dx2.originW;
            double w2_row = dx3.originW;

            // Walk the rows:
            for ( int r = MinR; r <= MaxR; ++r )
            {
                double w0 = w0_row;
                double w1 = w1_row;
                double w2 = w2_row;
                int index = r * raster.Cols + MinC;

                for ( int c = MinC; c <= MaxC; ++c )
                {
                    if ( w0 > -0.000000001 && w1 > -0.000000001 && w2 > -0.000000001 ) // Need slightly larger ball near origin...
                    {
                        // Example: at the centroid each weight is 1/3, so za 3, zb 6, zc 9 store
                        // 6; at a vertex the weights 1, 0, 0 store that vertex's value.
                        buffer[index] = (Single) ( w0 * za + w1 * zb + w2 * zc );
                    }

                    ++index;
                    w0 += dx.dw_col;
                    w1 += dx2.dw_col;
                    w2 += dx3.dw_col;

                }

                w0_row -= dx.dw_row;
                w1_row -= dx2.dw_row;
                w2_row -= dx3.dw_row;
            }
        }

        /// <summary>
        /// Fills every pixel from the leftmost to the rightmost column touched by the three edges
        /// in each row. The edge rasterizations update a per-row column span, and each span is then
        /// filled, so interior pixels are covered without a per-pixel test.
        /// </summary>
        public void RasterizePartialPixel( RasterDefinition raster, Action<Pixel> pixelAction )
        {
            // Create the range:
            var extent = Extent;
            // Rows of the bounding box, counting partly covered pixels. The table has one slot per
            // row, offset by MinRow.
            var pxRange = raster.GetPixelRange( extent, PixelRangeOptions.PartialPixelCovered );

            // Create the tuple table:
            var rows = new Tuple<int, int>[pxRange.RowCount];

            // Widens the stored column span for the pixel's row, or creates the span on the first
            // pixel seen in that row.
            void wu( Pixel px )
            {
                var row = px.Row - pxRange.MinRow;
                var range = rows[row];
                if ( range == null ) rows[row] = new Tuple<int, int>( px.Column, px.Column );
                else rows[row] = new Tuple<int, int>( Math.Min( range.Item1, px.Column ), Math.Max( range.Item2, px.Column ) );
            }

            Edge0.Rasterize( raster, wu );
            Edge1.Rasterize( raster, wu );
            Edge2.Rasterize( raster, wu );

            // Super simple:
            for ( int i = 0; i < rows.Length; i++ )
            {
                // Rows that no edge touched stay null and produce no pixels.
                if ( rows[i] != null )
                {
                    var row = i + pxRange.MinRow;
                    for ( int col = rows[i].Item1; col <= rows[i].Item2; col++ )
                    {
                        pixelAction( new Pixel( row, col ) );
                    }
                }
            }
        }

        /// <summary>
        /// One vertex's weight as a linear function. a and b are the negated gradient numerators
        /// and c is twice the signed area. originW is the weight at the first cell center, found as
        /// 1 plus the gradient dotted with the offset from the vertex to that center, since the
        /// weight is 1 at its own vertex. dw_col and dw_row are the changes per column and per row.
        /// </summary>
        private readonly struct BarycentricData
        {
            public readonly double originW;
            public readonly double dw_col;
            public readonly double dw_row;

            public BarycentricData( double a, double b, double c, double orginDeltaX, double originDeltaY, double cellSize )
            {
                // Example: for triangle (0,0),(2,0),(0,2), p1's weight has a = -2, b = 0, c = 4,
                // so delta_x = 0.5. With the first center at (0.5,0.5), originW = 1 - 0.5 * (2 -
                // 0.5) = 0.25, which is x/2 there; with cell size 1, each column adds 0.5.
                double delta_x = -a / c;
                double delta_y = -b / c;

                this.originW = 1.0 - delta_x * orginDeltaX - delta_y * originDeltaY;
                this.dw_col = delta_x * cellSize;
                this.dw_row = delta_y * cellSize;
            }
        }

        #endregion 
    }
}
