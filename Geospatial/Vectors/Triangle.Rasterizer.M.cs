/*
 * Scan-converts a triangle that carries Z and M. For each filled cell the callback gets its flat
 * index, the Z and M of the triangle's plane at the cell center, and one fixed direction nx, ny
 * derived from the plane. Triangles wholly outside the raster are rejected first, and a Plane is
 * built from the three points. Rows and column spans are then walked as in the 2D scanline
 * rasterizer, with Z and M stepped by their per-column gradients across each span.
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
        public static void Rasterize( RasterDefinition raster, Point4D p0, Point4D p1, Point4D p2, Action<int, double, double, double, double> fillCellAction )
        {
            if ( IsColinear( p0, p1, p2 ) ) return;

            // All three vertices lie beyond the same raster side, so no cell can be filled.
            if ( p0.X < raster.MinX  &&
                 p1.X < raster.MinX  &&
                 p2.X < raster.MinX ) return;

            if ( p0.X > raster.MaxX  &&
                 p1.X > raster.MaxX  &&
                 p2.X > raster.MaxX ) return;


            if ( p0.Y < raster.MinY  &&
                 p1.Y < raster.MinY  &&
                 p2.Y < raster.MinY ) return;

            if ( p0.Y > raster.MaxY  &&
                 p1.Y > raster.MaxY  &&
                 p2.Y > raster.MaxY ) return;


            Plane p = new Plane( p0, p1, p2 );

            // One column is one CellSize step in X, so these are the per-column increments of Z
            // and M along a span.
            double dZdX = p.dZ_dX * raster.CellSize;
            double dMdX = p.dM_dX * raster.CellSize;

            Point4D.SortByY( ref p0, ref p1, ref p2 );
            if ( p0.Y == p2.Y ) return;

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

            // Inverse slopes of the edges. The earlier p0.Y == p2.Y return keeps the long edge A-C
            // finite; a horizontal A-B edge is absorbed by the NaN check in the loop.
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

            // Check flip here:
            Double d;
            Double nx;
            Double ny;
            // Account for special cases:
            if ( Math.Abs( p.F ) > Math.Abs( p.E ) )
            {
                nx = 1.0;
                ny = -p.E / p.F;
                d = Math.Sqrt( 1.0 + ny * ny );
            }
            else
            {
                ny = 1.0;
                nx = -p.F / p.E;
                d = Math.Sqrt( 1.0 + nx * nx );
            }

            // Normalize:
            nx /= d;
            ny /= d;
            // After this flip, (A*nx + B*ny) * C is never negative, which pins the direction's
            // sign to the plane coefficients.
            if ( ( p.A * nx + p.B * ny ) * p.C < 0 )
            {
                nx = -nx;
                ny = -ny;
            }

            // Walk up the Y Direction:
            for ( int r = MaxR; r <= MinR; ++r )
            {
                int c1, c2;
                int start = r * raster.Cols;

                double x1 = C_loc;

                double x2;
                if ( y > p1.Y || double.IsNaN( AB_loc ) ) x2 = BC_loc; else x2 = AB_loc;

                // Edge A-C may lie on either side of the other boundary, so the pair is ordered to
                // make x1 the left end.
                if ( x1 > x2) PM.Swap( ref x1, ref x2 );

                c1 = raster.Col( x1 );
                if ( raster.CellCenterX( c1 ) < x1 ) ++c1;

                c2 = raster.Col( x2 );
                if ( raster.CellCenterX( c2 ) > x2 ) --c2;

                if ( !( c2 < 0 || c1 >= raster.Cols ) )
                {
                    if ( c1 < 0 ) c1 = 0;
                    if ( c2 >= raster.Cols ) c2 = raster.Cols - 1;

                    // Z and M restart at the first clamped column's center, so a span clipped on
                    // the left still gets the plane's values. Each later column adds one gradient
                    // step instead of re-evaluating the plane.
                    x1 = raster.CellCenterX( c1 ); // Starting position Point3D.
                    double value = p.Z( x1, y );
                    double Mvalue = p.M( x1, y );
                    for ( int c = c1; c <= c2; ++c )
                    {
                        fillCellAction( start + c, value, Mvalue, nx, ny );
                        value += dZdX;
                        Mvalue += dMdX;
                    }
                }

                y -= raster.CellSize;
                C_loc -= dAC;
                BC_loc -= dBC;
                AB_loc -= dAB;
            }

            return;
        }
    }
}
