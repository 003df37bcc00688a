/*
 * Holds only a cell size, which the constructor sets once.
 */
namespace Geospatial.Rasters
{
    public class RegisteredRasterCollection
    {
        public readonly double CellSize;


        public RegisteredRasterCollection(double cellSize)
        {
            CellSize = cellSize;
        }


    }



}
