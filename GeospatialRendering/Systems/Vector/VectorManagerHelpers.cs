using Geospatial.Rasters.Convolution;
using Geospatial.Systems.Shapes;
using Geospatial.Vectors;
using IPolygon = Geospatial.Systems.Shapes.IPolygon;
using Microsoft.Extensions.Logging;
using Utility.Logging;

namespace Geospatial.Rendering.Systems.Vector;

public static class VectorManagerHelpers
{
   #region Fields

   private static readonly ILogger _logger = LogHelper.GetLogger("VectorManagerHelpers");

   #endregion

   /// <summary>
   /// Maps a shape to its vector kind by the first interface it implements, so a shape that
   /// implements several gets the earliest case.
   /// </summary>
   public static VectorType ToVectorType(this IShape shape)
   {
      switch (shape)
      {
         case IEllipse _:
            return VectorType.Point;
         case ISegment _:
            return VectorType.Segment;
         case ILine _:
            return VectorType.Line;
         case IPolygon _:
            return VectorType.Polygon;
         default:
            // Any other shape kind, including null, throws instead of falling back to a default
            // type.
            throw new NotImplementedException();
      }
   }

   /// <summary>
   /// Normalize the vector manager transformation if we are too far away from the center
   /// </summary>
   /// <param name="vm">Vector manager instance</param>
   /// <param name="screenCenter">Location of center of screen relative to top left corner of screen control</param>
   /// <param name="cellSizeX">X Cell size of a single cell of the loaded raster in world units</param>
   /// <param name="cellSizeY">Y Cell size of a single cell of the loaded raster in world units</param>
   public static bool TryNormalize(this IVectorManager vm, Point screenCenter, double cellSizeX, double cellSizeY)
   {
      // A null manager reports that no normalization happened rather than throwing.
      if (vm == null)
      {
         return false;
      }

      Matrix3x3D baseTransform = vm.BaseTransform;
      Point tfScreenCenter = baseTransform.Transform(screenCenter);

      // The limit is cellSize / 1E-7; a cell size of 0.5 allows an offset of 5,000,000 world units
      // before a reset.
      double maxDx = cellSizeX / 1E-7;
      double maxDy = cellSizeY / 1E-7;

      // Each axis is checked against its own limit, and exceeding either one is enough to
      // normalize.
      bool shouldNormalizeX = Math.Abs(tfScreenCenter.X) > maxDx;
      bool shouldNormalizeY = Math.Abs(tfScreenCenter.Y) > maxDy;
      if (shouldNormalizeX || shouldNormalizeY)
      {
         // Passes the negated screen center, so (400, 300) becomes (-400, -300).
         Point normPt = new Point(-screenCenter.X, -screenCenter.Y);
         vm.Normalize(normPt);

         _logger.LogInformation("Normalizing vector manager.");
         // True only when Normalize was called, so callers can tell that the transform moved.
         return true;
      }
      return false;
   }
}
