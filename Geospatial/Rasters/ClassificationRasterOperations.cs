/*
 * Resamples an integer class raster onto the grid with nearest-neighbour sampling, rasterizes the
 * polygon on that same grid, counts the class values of the covered cells and returns each class's
 * share of those cells.
 */
using Geospatial.Rasterizers;
using Geospatial.Vectors;
using System.Collections.Generic;
using System.Linq;

namespace Geospatial.Rasters
{
    public static class ClassificationRasterOperations
    {
        public static Dictionary<int, double> SampleClassifications(IResample<int> resampler, Polygon polygon, RasterDefinition rd)
        {
            var data = resampler.Resample(new ResampleArgs(rd, InterpolationMode.Nearest));
            var dic = new Dictionary<int, int>();
            var rast = new PolygonRasterizer(rd);
            rast.Rasterize(polygon, (px) =>
            {
                int val = data[px];
                dic.TryGetValue(val, out var c);
                dic[val] = c + 1;
            });

            var total = dic.Values.Sum();
            var rtn = new Dictionary<int, double>();
            foreach (var k in dic)
            {
                // Counts {1:3, 2:1} give 0.75 and 0.25; a polygon covering no cells yields an
                // empty result.
                rtn[k.Key] = k.Value / (double)total;
            }
            return rtn;
        }

    }
}
