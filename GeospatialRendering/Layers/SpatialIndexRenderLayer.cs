/*
 * Draws a spatial index's grid as an unfilled square outline for every raster cell.
 */
using Geospatial.DataStructures;
using Geospatial.Rasters;
using Geospatial.Rendering;
using Geospatial.Rendering.Layers;
using Geospatial.Vectors;
using Utility;

namespace Geospatial.Rendering.Layers;

/// <summary>
/// Convenience class for viewing images of spatial indices. 
/// </summary>
public class SpatialIndexRenderLayer : PolygonRenderLayer
{   
   public static List<Polygon> BuildPolygons(SpatialIndex spIdx)
      {
         // Capacity matches the cell count, so the list is never resized.
         var ret = new List<Polygon>(spIdx.Raster.CellCount);
         for (int cellIndex = 0; cellIndex < spIdx.Raster.CellCount; cellIndex++)
         {
            ret.Add(Polygon.FromExtent(spIdx.Raster.CellExtent(cellIndex)));
         }
         return ret;
      }

   public SpatialIndexRenderLayer(SpatialIndex spIdx) : base(BuildPolygons(spIdx)) {
       // Outlines only, so the cells do not cover what lies beneath.
       RenderFill = false;
   }
}
