/*
 * Declares the delegate slots through which a VectorManager can build shapes and add geometry to
 * them without knowing the concrete shape types. ShapeDelegates holds one field per operation, and
 * the generic holder classes give one Add field for each geometry type argument. All of these are
 * static fields of nested classes in a generic class, so each closed VectorManager type and each
 * holder type argument gets its own set. They start out null until something assigns them.
 */
using Geospatial.Rasters.Convolution;
using Geospatial.Rendering.Layers;
using Geospatial.Systems.Shapes;
using Geospatial.Vectors;
using Utility.Metadata;
using Utility.Observables;
using Utility.VisualElements;

namespace Geospatial.Rendering.Systems.Vector;

public partial class VectorManager<VectorCanvas, Shape, ContiguousPolygonCollection, ContiguousMultiPolygonCollection, SegmentShape, ContiguousLineCollection, ContiguousEllipseCollection, TextShape, VectorGroup, TransformSystem> : IVectorManager, IHasMetadata
   where VectorCanvas : class, ICanvas
   where Shape : class, IShape
   where SegmentShape : class, ISegment, Shape, new()
   where ContiguousPolygonCollection : class, IContiguousLineCollection, Shape, new()
   where ContiguousMultiPolygonCollection : class, IContiguousComplexPolygonCollection, Shape, new()
   where ContiguousLineCollection : class, IContiguousLineCollection, Shape, new()
   where ContiguousEllipseCollection : class, IContiguousEllipseCollection, Shape, new()
   where TextShape : class, IText, Shape, new()
   where VectorGroup : class, IVectorCanvas, new()
   where TransformSystem : class, ITransformSystem
{
   /// <summary>
   /// Handlers receive the transformation matrix.
   /// </summary>
   public delegate void TransformationFromBaseChangedEvent(Matrix3x3D transformation);

   /// <summary>
   /// The Create functions return a new shape as Shape. The Add actions fill a shape with geometry
   /// under the given Matrix3x3D; the int variants also take a count.
   /// </summary>
   private static class ShapeDelegates
   {
      public static Func<Shape> CreateTextShape;
      public static Action<Shape, ILabelDefinition, Matrix3x3D> AddLabel;
      public static Func<Shape> CreateEllipseShape;
      public static Action<Shape, IReadOnlyList<Point>, int, Matrix3x3D> AddPointList;
      public static Action<Shape, Memory<Point>, int, Matrix3x3D> AddPointMemory;
      public static Func<Shape> CreateSegmentShape;
      public static Action<Shape, Segment, Matrix3x3D> AddSegment;
      public static Func<Shape> CreateLineShape;
      public static Action<Shape, IReadOnlyList<Memory<Point>>, Matrix3x3D> AddLineMemories;
      public static Action<Shape, Memory<Point>, Matrix3x3D> AddLineMemory;
      public static Func<Shape> CreatePolygonShape;
      public static Func<Shape> CreateMultiPolygonShape;
      public static Action<Shape, IReadOnlyList<ImmutableMultiPartPolygon>, Matrix3x3D> AddMultiPartPolygons;
   }

   /// <summary>
   /// Each closed type, such as ComplexPolygonAdder&lt;T&gt; for a given T, has its own Add field,
   /// so a delegate for that exact type is reached with no lookup.
   /// </summary>
   private static class ComplexPolygonAdder<T> where T : ComplexPolygon
   {
      public static Action<Shape, T, Matrix3x3D> Add;
   }

   private static class ComplexPolygonListAdder<T> where T : ComplexPolygon
   {
      public static Action<Shape, IReadOnlyList<T>, Matrix3x3D> Add;
   }

   private static class PolylineAdder<T> where T : Polyline
   {
      public static Action<Shape, T, Matrix3x3D> Add;
   }

   private static class PointListsAdder<T> where T : IReadOnlyList<Point>
   {
      public static Action<Shape, IReadOnlyList<T>, Matrix3x3D> Add;
   }

   /// <summary>
   /// The sized variants pass an extra int with the point list or lists.
   /// </summary>
   private static class SizedPointListAdder<T> where T : IReadOnlyList<Point>
   {
      public static Action<Shape, T, int, Matrix3x3D> Add;
   }

   private static class SizedPointListsAdder<T> where T : IReadOnlyList<Point>
   {
      public static Action<Shape, IReadOnlyList<T>, int, Matrix3x3D> Add;
   }

   private static class PolygonAdder<T> where T : Polygon
   {
      public static Action<Shape, T, Matrix3x3D> Add;
   }

   /// <summary>
   /// A second slot per polygon type, kept apart from PolygonAdder so that edges can be added by
   /// different code than filled polygons.
   /// </summary>
   private static class PolygonEdgeAdder<T> where T : Polygon
   {
      public static Action<Shape, T, Matrix3x3D> Add;
   }
}
