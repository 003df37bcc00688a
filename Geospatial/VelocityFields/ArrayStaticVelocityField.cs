/*
 * A static velocity field backed by a grid of vectors spread over a rectangular extent. Lookups
 * map a point to the grid cell that holds it. An export writes the X and Y parts to two separate
 * raw binary files. Row 0 is the top of the extent and column 0 its left edge.
 */
using System;
using System.Linq;
using System.IO;

namespace Geospatial.VelocityFields
{
    using Vectors;

    public class ArrayStaticVelocityField : IStaticVelocityField
    {
        Extent _bbox;
        Vector[, ] _velocities; 

        public ArrayStaticVelocityField(Vector[ , ] velocities, Extent viewWindow)
        {
            _velocities = velocities;
            _bbox = viewWindow;
        }

        public Vector GetVelocity(Point point)
        {
            // Points outside the extent give Vector.NullVelocity, which the Runge-Kutta steppers
            // treat as the end of a path.
            if (_bbox.IsOOB(point))
                return Vector.NullVelocity;

            float x = (float)((point.X - _bbox.Left) / _bbox.Width);
            float y = (float)((_bbox.Top - point.Y) / _bbox.Height);

            int col = (int)Math.Floor(x * _velocities.GetLength(1));
            int row = (int)Math.Floor(y * _velocities.GetLength(0));

            // Clamping keeps a point on the right or bottom edge in the last cell: width 100 with
            // 10 columns maps x 100 to col 10, clamped to 9.
            col = Math.Min(Math.Max(col, 0), _velocities.GetLength(1) - 1);
            row = Math.Min(Math.Max(row, 0), _velocities.GetLength(0) - 1);

            return _velocities[row, col];
        }

        public void ExportFLT(string filenameVX, string filenameVY)
        {                    
            // Existing files are removed first because FileMode.CreateNew throws when the file
            // exists. Both files are then written top row first, left to right, with no header.
            File.Delete(filenameVX);
            File.Delete(filenameVY);

            using (var fs = new FileStream(filenameVX, FileMode.CreateNew))
            {
                using (var fs2 = new FileStream(filenameVY, FileMode.CreateNew))
                {
                    using (BinaryWriter bw = new BinaryWriter(fs))
                    {
                        using (BinaryWriter bw2 = new BinaryWriter(fs2))
                        {

                            for (int r = 0; r < _velocities.GetLength(0); r++)
                            {
                                for (int c = 0; c < _velocities.GetLength(1); c++)
                                {
                                    bw.Write(_velocities[r, c].X);
                                    bw2.Write(_velocities[r, c].Y);
                                }
                            }
                        }
                    }
                }
            }
        }
    }
}
