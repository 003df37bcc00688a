/*
 * Rasterizes a triangle with Z values, giving the callback each filled cell's index and its
 * interpolated Z. The static UseNewRasterizerMethod switch chooses between two algorithms. The
 * scanline path sorts vertices by Y, walks row spans between edges, and steps Z across each span
 * with a Plane's X gradient. The edge-function path clips to pixels whose centers the bounding box
 * covers, sets up three edge functions at the first pixel center with GetBary, and advances them
 * by constant steps per column and row. It tests their signs for coverage and uses them to weight
 * Z.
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
        public static void RasterizeZ( RasterDefinition raster, Point3D p0, Point3D p1, Point3D p2, Action<int, double> fillCellAction )
        {
            // The switch is a shared static field, so setting it changes the algorithm for every
            // caller.
            if ( UseNewRasterizerMethod )
            {
                RasterizeInternalBarycentricDeltas( raster, p0, p1, p2, fillCellAction );
            }
            else
            {
                Triangle.RasterizeZInternal( raster, p0, p1, p2, fillCellAction );
            }
        }

        /// <summary>
        /// Same row and span logic as the 2D Rasterize, with a Plane through the three points
        /// supplying Z.
        /// </summary>
        static void RasterizeZInternal( RasterDefinition raster, Point3D p0, Point3D p1, Point3D p2, Action<int, double> fillCellAction )
        {
            if ( IsColinear( p0, p1, p2 ) ) return;

            Plane p = new Plane( p0, p1, p2 );
            // Z increment for one column step along a span.
            double dZdX = p.dZ_dX * raster.CellSize;

            Point3D.SortByY( ref p0, ref p1, ref p2 );

            int MaxR;
            if ( p2.Y > raster.MaxY ) MaxR = 0;
            else
            {
                MaxR = raster.Row( p2.Y );
                if ( p2.Y < raster.CellCenterY( MaxR ) ) ++MaxR;
            }

            int MinR;
            if ( p0.Y < raster.MinY ) MinR = raster.Rows - 1;
            else
            {
                MinR = raster.Row( p0.Y );
                if ( p0.Y > raster.CellCenterY( MinR ) ) --MinR;
            }

            if ( MaxR > MinR ) return;

            double dA_to_C = ( p2.X - p0.X ) / ( p2.Y - p0.Y );
            double dB_to_C = ( p2.X - p1.X ) / ( p2.Y - p1.Y );
            double dA_to_B = ( p1.X - p0.X ) / ( p1.Y - p0.Y );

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
                if ( y > p1.Y || double.IsNaN( AB_loc ) ) x2 = BC_loc; else x2 = AB_loc;

                PM.SwapIfLarger( ref x1, ref x2 );

                c1 = raster.Col( x1 );
                if ( raster.CellCenterX( c1 ) < x1 ) ++c1;

                c2 = raster.Col( x2 );
                if ( raster.CellCenterX( c2 ) > x2 ) --c2;

                if ( !( c2 < 0 || c1 >= raster.Cols ) )
                {
                    if ( c1 < 0 ) c1 = 0;
                    if ( c2 >= raster.Cols ) c2 = raster.Cols - 1;

                    // Z is evaluated at the first clamped column's center, then grows by dZdX per
                    // column.
                    x1 = raster.CellCenterX( c1 ); // Starting position Point3D.
                    double value = p.Z( x1, y );

                    for ( int c = c1; c <= c2; ++c )
                    {
                        fillCellAction.Invoke( start + c, value );
                        value += dZdX;
                    }
                }

                y -= raster.CellSize;
                C_loc -= dAC;
                BC_loc -= dBC;
                AB_loc -= dAB;
            }

            return;
        }

        static void RasterizeInternalBarycentricDeltas( RasterDefinition raster, Point3D p0, Point3D p1, Point3D p2, Action<int, double> fillCellAction )
        {
            if ( IsColinear( p0, p1, p2 ) ) return;
             
            // Bounding box built from the three vertices' XY positions.
            var extent = Extent.Union( new Point[] { p0.AsPoint2D(), p1.AsPoint2D(), p2.AsPoint2D() } );

            var pixelRange = raster.GetPixelRange( extent, PixelRangeOptions.CenterPixelCovered );
            // No pixel center falls inside the box, so nothing is drawn.
            if ( pixelRange.IsNull() ) return;

            // Edge functions are evaluated at the first pixel center and then advanced
            // by constant deltas per column and per row:

            Point origin = new Point( raster.CellCenterX( pixelRange.MinCol ), raster.CellCenterY( pixelRange.MaxRow ) );

            // Each edge function belongs to the vertex opposite that edge. delta0 uses edge p1-p2,
            // so it is zero along that edge and, divided by the sum of all three, gives p0's
            // weight.
            BaryDelta delta0 = GetBary( p1, p2, origin );
            BaryDelta delta1 = GetBary( p2, p0, origin );
            BaryDelta delta2 = GetBary( p0, p1, origin );


            double cellSize = raster.CellSize;

            double DELTA0_X = delta0.DeltaX * cellSize;
            double DELTA1_X = delta1.DeltaX * cellSize;
            double DELTA2_X = delta2.DeltaX * cellSize;

            double DELTA0_Y = delta0.DeltaY * cellSize;
            double DELTA1_Y = delta1.DeltaY * cellSize;
            double DELTA2_Y = delta2.DeltaY * cellSize;

            // The three edge functions add to the same value at any point, the cross product of
            // the triangle's edges (twice its signed area), so summing them at the origin gives
            // the normalizer. Its sign follows the winding.
            double triangleArea = delta0.StartValue + delta1.StartValue + delta2.StartValue;

            // We walk up the rows from bottom to top:
            for ( int row = pixelRange.MaxRow; row >= pixelRange.MinRow; row-- )
            {
                // Each row restarts at the left column from that row's start values.
                double w0_row = delta0.StartValue;
                double w1_row = delta1.StartValue;
                double w2_row = delta2.StartValue;

                // Inner loop 
                for ( int col = pixelRange.MinCol; col <= pixelRange.MaxCol; col++ )
                {
                    // A pixel is inside when all three functions share a sign, so either winding
                    // works; a center exactly on an edge gives a zero and is not filled.
                    if ( ( w0_row > 0 && w1_row > 0 && w2_row > 0 ) || ( w0_row < 0 && w1_row < 0 && w2_row < 0 ) )
                    {
                        // Example: for vertices (0,0),(2,0),(0,2) with Z 0, 4, 8 and a center at
                        // (0.5,0.5), the functions are 2, 1, 1 and the area term is 4. That gives
                        // weights 0.5, 0.25, 0.25 and z = (0 + 4 + 8) / 4 = 3.
                        double z = ( w0_row * p0.Z + w1_row * p1.Z + w2_row * p2.Z ) / triangleArea; // z is a weighted mean of 3 values...

                        fillCellAction.Invoke( row * raster.Cols + col, z );
                    }

                    // One column right: each function grows by its X gradient times the cell size.
                    w0_row += DELTA0_X;
                    w1_row += DELTA1_X;
                    w2_row += DELTA2_X;
                }

                // update for next row:
                delta0.StartValue += DELTA0_Y;
                delta1.StartValue += DELTA1_Y;
                delta2.StartValue += DELTA2_Y;
            }
        }
    }
}
