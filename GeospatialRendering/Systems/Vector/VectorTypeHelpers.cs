/*
 * Maps a geometry object or a string to the VectorType used to draw it, throwing
 * NotImplementedException for anything else.
 */
using Geospatial.Vectors;

namespace Geospatial.Rendering.Systems.Vector;

public static class VectorTypeHelpers
{
   public static VectorType GetBestVectorType(object obj)
   {
      VectorType vectorType;
      // Cases are tested top to bottom, so an object matching two patterns gets the first. A null
      // object matches no case and reaches the throw.
      switch (obj)
      {
         case Polygon _:
            vectorType = VectorType.Polygon;
            break;
         case Polyline _:
            vectorType = VectorType.Line;
            break;
         case Point _:
            vectorType = VectorType.Point;
            break;
         case Segment _:
            vectorType = VectorType.Segment;
            break;
         case ComplexPolygon _:
            vectorType = VectorType.ComplexPolygon;
            break;
         case string _:
            vectorType = VectorType.Text;
            break;
         default:
            throw new NotImplementedException();
      }
      return vectorType;
   }
}
