/*
 * A class with no state and only a parameterless constructor.
 */
using Utility;


namespace Geospatial.Rasters
{
    public class Range1DWithHoles
    { 
        public Range1DWithHoles()
        {            
        }       
    }
}
