/*
 * Decides whether two map points count as the same point or node, converting a fixed pixel
 * tolerance to map distance by multiplying it by cellSize.
 */
using Geospatial.Vectors;

namespace Geospatial.Rendering.Editing
{
   public class EditableVectorHelpers
   {
      public const int DuplicatePointPixelTolerance = 5;
      public const int DuplicateNodePixelTolerance = 10;

      public static bool IsHitTestWithinDuplicatePointTolerance(Point pt1, Point pt2, double cellSize)
      {
         double distance = pt1.DistanceTo(pt2);
         // Example: cellSize 0.5 gives 2.5 map units. A distance of exactly 2.5 is not a
         // duplicate, because the test is strict.
         double maxDistance = DuplicatePointPixelTolerance * cellSize;

         return distance < maxDistance;
      }

      public static bool IsHitTestWithinDuplicateNodeTolerance(Point pt1, Point pt2, double cellSize)
      {
         double distance = pt1.DistanceTo(pt2);
         // Nodes use twice the point tolerance: 10 pixels, or 5 map units at cellSize 0.5.
         double maxDistance = DuplicateNodePixelTolerance * cellSize;

         return distance < maxDistance;
      }
   }
}
