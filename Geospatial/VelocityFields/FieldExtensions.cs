/*
 * Samples any static velocity field at cell centres to build a grid that the raster stepper can
 * follow.
 */
namespace Geospatial.VelocityFields
{
    using Geospatial.Vectors;

    public static class FieldExtensions
    {
        public static Vector[,] Rasterize(this IStaticVelocityField field, Extent bbox, int pxWidth, int pxHeight)
        {
            Vector[,] vels = new Vector[pxHeight, pxWidth];

            double x_res = bbox.Width / pxWidth;
            double y_res = bbox.Height / pxHeight;

            // One averaged cell size is used for both axes, and row 0 starts at the lower-left
            // corner.
            float cellsize = (float)(x_res + y_res) / 2f;

            for (int y = 0; y < pxHeight; y++)
            {
                for (int x = 0; x < pxWidth; x++)
                {
                    Point pt = bbox.LowerLeft + new Vector((x + .5f) * cellsize, (y + .5f) * cellsize);
                    vels[y, x] = field.GetVelocity(pt);
                    if (vels[y, x] != Vector.NullVelocity)
                    {
                        // Dividing by cellsize gives velocities in cells per unit time; null
                        // velocities are left as they are so they still mark missing data.
                        vels[y, x] = vels[y, x] / cellsize;
                    }
                }
            }

            return vels;
        }

    }
}
