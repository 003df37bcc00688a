/*
 * Keeps a private copy of an ordered list of raster definitions, one per pyramid level, with the
 * first treated as the base level.
 */
using System.Collections.Generic;
using System.Linq;

namespace Geospatial.Rasters
{
    public class PyramidDefinition
    {
        private List<RasterDefinition> _pyramidLevels;

        public List<RasterDefinition> PyramidLevels { get { return _pyramidLevels; } }

        public RasterDefinition BasePyramidLevel { 
            get
            {
                // Gives the default value when there are no levels.
                return _pyramidLevels?.FirstOrDefault();
            } 
        }

        public PyramidDefinition(IList<RasterDefinition> pyramidLevels)
        {
            // ToList copies the caller's list, so later changes to that list do not reach this
            // definition.
            _pyramidLevels = pyramidLevels.ToList();
        }
    }
}
