/*
 * Routes each vector update to a handler chosen by the vector's stored type, looked up in
 * _vectorData by id, rather than by the shape of the data passed in. It also defines the redraw
 * helpers for text, point and segment vectors, which all go through InternalRedrawVector. For text
 * and point vectors, a redraw hands InternalRedrawVector four things: a factory for a new shape, a
 * static apply lambda, a payload, and a function that gives an on-screen count. Point redraws read
 * the point size from the vector's symbology. The ellipse updaters then write every transformed
 * point into one contiguous ellipse collection. Combinations of data and vector type that are not
 * handled end in an exception.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using Geospatial.Rendering.Boundaries.Events;
using static Geospatial.Rendering.Extensions;
using Geospatial.Rendering.Units;
using Geospatial.Systems;
using Geospatial.Systems.Shapes;
using Geospatial.Core.Units;
using Geospatial.Rendering.Features.Vector;
using Geospatial.Rendering.Interfaces;
using Geospatial.Rendering.Visuals;
using Geospatial.Systems.Renderer;
using Geospatial.Rendering.Styles.VectorMarkers.Points;
using Geospatial.Rendering.Timing;
using Geospatial.Core.Rendering;
using Geospatial.Rasters.Convolution;
using Geospatial.Rendering.Styles.Texts;
using Geospatial.Vectors;
using Geospatial.Rendering.States;
using Geospatial.Core.VectorIDSystem;
using Geospatial.Core.Exceptions;
using Utility.Core;
using Utility.DataStructures;
using Utility.IO;
using Utility.Metadata;
using Utility.Metadata.DataStructures;
using Utility.Metadata.DataStructures.Queue;
using Utility.Metadata.Standards;
using Utility.Threading;
using Utility.VisualElements;

// ReSharper disable once CheckNamespace
namespace Geospatial.Rendering.Systems.Vector;

/// <typeparam name="VectorCanvas">The subcanvas type for each vector visual.</typeparam>
/// <typeparam name="Shape">The shape type that can be contained within an VectorCanvas class.</typeparam>
/// <typeparam name="ContiguousPolygonCollection">The type of VectorCanvas that can be used to contain polygons.</typeparam>
/// <typeparam name="ContiguousMultiPolygonCollection">The type of VectorCanvas that can be used to contain multi-polygons.</typeparam>
/// <typeparam name="SegmentShape">The type of shape that is used to represent a segment vector.</typeparam>
/// <typeparam name="ContiguousLineCollection">The type of VectorCanvas that can be used to contain lines.</typeparam>
/// <typeparam name="ContiguousEllipseCollection">The type of VectorCanvas that can be used to contain ellipses.</typeparam>
/// <typeparam name="TextShape">The class implementation for a text that can be manipulated.</typeparam>
/// <typeparam name="VectorGroup">The type of VectorCanvas that can be used to contain various shapes.</typeparam>
/// <typeparam name="TransformSystem">The type of object that will take care of zoom and pan functionality.</typeparam>
public partial class VectorManager<VectorCanvas, Shape, ContiguousPolygonCollection, ContiguousMultiPolygonCollection,
    SegmentShape, ContiguousLineCollection, ContiguousEllipseCollection, TextShape, VectorGroup, TransformSystem>
  : IVectorManager, IHasMetadata
  where VectorCanvas : class, ICanvas
  where Shape : class, IShape
  where ContiguousPolygonCollection : class, IContiguousLineCollection, Shape, new()
  where ContiguousMultiPolygonCollection : class, IContiguousComplexPolygonCollection, Shape, new()
  where SegmentShape : class, ISegment, Shape, new()
  where ContiguousLineCollection : class, IContiguousLineCollection, Shape, new()
  where ContiguousEllipseCollection : class, IContiguousEllipseCollection, Shape, new()
  where TextShape : class, IText, Shape, new()
  where VectorGroup : class, IVectorCanvas, new()
  where TransformSystem : class, ITransformSystem
{
  #region IVectorManager Support

  /// <summary>Updates the vector with the spatial data for a point vector.</summary>
  public void UpdateVector(VectorID id, double x, double y)
  {
    // The stored VectorType decides the handler, so a single x/y pair can update a point, segment,
    // line or polygon vector, and each type interprets the coordinates in its own way.
    switch (_vectorData[id].Type)
    {
      case VectorType.Point:
        UpdatePointVector(id, x, y);
        break;
      case VectorType.Segment:
        UpdateSegmentVector(id, x, y);
        break;
      case VectorType.Line:
        UpdateLineVector(id, x, y);
        break;
      case VectorType.Polygon:
        UpdatePolygonVector(id, x, y);
        break;
      case VectorType.ComplexPolygon:
        throw new NotImplementedException();
      case VectorType.Text:
        throw new NotImplementedException();
      default:
        throw new NotImplementedException();
    }
  }

  /// <summary>Updates the vector with the spatial data for a batch of point vectors.</summary>
  public void UpdateVector(VectorID id, IReadOnlyList<double> xs, IReadOnlyList<double> ys)
  {
    // The two coordinate lists are forwarded untouched to the chosen handler, so any pairing or
    // length check between xs and ys happens there.
    switch (_vectorData[id].Type)
    {
      case VectorType.Point:
        UpdatePointVector(id, xs, ys);
        break;
      case VectorType.Segment:
        UpdateSegmentVector(id, xs, ys);
        break;
      case VectorType.Line:
        UpdateLineVector(id, xs, ys);
        break;
      case VectorType.Polygon:
        UpdatePolygonVector(id, xs, ys);
        break;
      case VectorType.ComplexPolygon:
        throw new NotImplementedException();
      case VectorType.Text:
        throw new NotImplementedException();
      default:
        throw new NotImplementedException();
    }
  }

  /// <summary>Updates the vector with the spatial data for a segment vector.</summary>
  public void UpdateVector(VectorID id, Segment seg)
  {
    switch (_vectorData[id].Type)
    {
      case VectorType.Point:
        UpdatePointVector(id, seg);
        break;
      case VectorType.Segment:
        UpdateSegmentVector(id, seg);
        break;
      case VectorType.Line:
        // Line and polygon vectors throw NotSupportedException for segment input, not
        // NotImplementedException, so callers can tell a rejected pairing apart from other
        // failures.
        throw new NotSupportedException();
      case VectorType.Polygon:
        throw new NotSupportedException();
      case VectorType.Text:
        throw new NotImplementedException();
      default:
        throw new NotImplementedException();
    }
  }

  /// <summary>Updates the vector with the spatial data for a batch of segment vectors.</summary>
  public void UpdateVector(VectorID id, IReadOnlyList<Segment> segments)
  {
    // Same routing as the single-segment overload, with the whole segment list passed to one
    // handler call.
    switch (_vectorData[id].Type)
    {
      case VectorType.Point:
        UpdatePointVector(id, segments);
        break;
      case VectorType.Segment:
        UpdateSegmentVector(id, segments);
        break;
      case VectorType.Line:
        throw new NotSupportedException();
      case VectorType.Polygon:
        throw new NotSupportedException();
      case VectorType.Text:
        throw new NotImplementedException();
      default:
        throw new NotImplementedException();
    }
  }

  /// <summary>Updates the vector with the spatial data for a line vector.</summary>
  public void UpdateVector(VectorID id, Polyline pl)
  {
    // A polyline is accepted by every simple vector type; the handler for the stored type decides
    // how the polyline's vertices are used.
    switch (_vectorData[id].Type)
    {
      case VectorType.Point:
        UpdatePointVector(id, pl);
        break;
      case VectorType.Segment:
        UpdateSegmentVector(id, pl);
        break;
      case VectorType.Line:
        UpdateLineVector(id, pl);
        break;
      case VectorType.Polygon:
        UpdatePolygonVector(id, pl);
        break;
      case VectorType.ComplexPolygon:
        throw new NotImplementedException();
      case VectorType.Text:
        throw new NotImplementedException();
      default:
        throw new NotImplementedException();
    }
  }

  /// <summary>Updates the vector with the spatial data for a batch of line vectors.</summary>
  public void UpdateVector(VectorID id, IReadOnlyList<Polyline> lines)
  {
    switch (_vectorData[id].Type)
    {
      case VectorType.Point:
        UpdatePointVector(id, lines);
        break;
      case VectorType.Segment:
        UpdateSegmentVector(id, lines);
        break;
      case VectorType.Line:
        UpdateLineVector(id, lines);
        break;
      case VectorType.Polygon:
        UpdatePolygonVector(id, lines);
        break;
      case VectorType.ComplexPolygon:
        throw new NotImplementedException();
      case VectorType.Text:
        throw new NotImplementedException();
      default:
        throw new NotImplementedException();
    }
  }

  /// <summary>Updates the vector with the spatial data for a polygon vector.</summary>
  public void UpdateVector(VectorID id, Polygon polygon)
  {
    // Unlike the coordinate and polyline overloads, there is no ComplexPolygon case here, so a
    // complex polygon vector falls to the default branch.
    switch (_vectorData[id].Type)
    {
      case VectorType.Point:
        UpdatePointVector(id, polygon);
        break;
      case VectorType.Segment:
        UpdateSegmentVector(id, polygon);
        break;
      case VectorType.Line:
        UpdateLineVector(id, polygon);
        break;
      case VectorType.Polygon:
        UpdatePolygonVector(id, polygon);
        break;
      case VectorType.Text:
        throw new NotImplementedException();
      default:
        throw new NotImplementedException();
    }
  }

  /// <summary>Updates the vector with the spatial data for a batch of polygon vectors.</summary>
  public void UpdateVector(VectorID id, IReadOnlyList<Polygon> polygons)
  {
    switch (_vectorData[id].Type)
    {
      case VectorType.Point:
        UpdatePointVector(id, polygons);
        break;
      case VectorType.Segment:
        UpdateSegmentVector(id, polygons);
        break;
      case VectorType.Line:
        UpdateLineVector(id, polygons);
        break;
      case VectorType.Polygon:
        UpdatePolygonVector(id, polygons);
        break;
      case VectorType.Text:
        throw new NotImplementedException();
      default:
        throw new NotImplementedException();
    }
  }

  /// <summary>Updates the vector with the spatial data for a complex/multi-part polygon vector.</summary>
  public void UpdateVector(VectorID id, ComplexPolygon polygon)
  {
    // Complex polygon data goes only to complex polygon vectors; the early return means the throw
    // below runs only when the stored type is something else.
    if (_vectorData[id].Type == VectorType.ComplexPolygon)
    {
      UpdateComplexPolygonVector(id, polygon);
      return;
    }

    throw new NotImplementedException();
  }

  /// <summary>Updates the vector with the spatial data for a complex/multi-part polygon vector.</summary>
  public void UpdateVector(VectorID id, IReadOnlyList<ComplexPolygon> polygons)
  {
    if (_vectorData[id].Type == VectorType.ComplexPolygon)
    {
      UpdateComplexPolygonVector(id, polygons);
      return;
    }

    throw new NotImplementedException();
  }

  /// <summary>
  /// Updates the vector with the spatial data for a batch of lines held in contiguous memory.
  /// </summary>
  public void UpdateVector(VectorID id, IReadOnlyList<Memory<Point>> lines)
  {
    // Contiguous-memory line batches are routed only to Line and Polygon vectors; every other
    // stored type reaches the default throw.
    switch (_vectorData[id].Type)
    {
      case VectorType.Line:
        UpdateLineVector(id, lines);
        break;
      case VectorType.Polygon:
        UpdatePolygonVector(id, lines);
        break;
      default:
        throw new NotImplementedException();
    }
  }

  /// <summary>
  /// Only Line vectors take a single contiguous line; the return skips the throw below.
  /// </summary>
  public void UpdateVector(VectorID id, Memory<Point> line)
  {
    if (_vectorData[id].Type == VectorType.Line)
    {
      UpdateLineVector(id, line);
      return;
    }

    throw new NotImplementedException(); // meaning the thing is the wrong type...
  }

  /// <summary>
  /// Immutable multi-part polygons are forwarded only to complex polygon vectors.
  /// </summary>
  public void UpdateVector(VectorID id, IReadOnlyList<ImmutableMultiPartPolygon> lines)
  {
    if (_vectorData[id].Type == VectorType.ComplexPolygon)
    {
      UpdateComplexPolygonVector(id, lines);
      return;
    }

    throw new NotImplementedException(); // meaning the thing is the wrong type...
  }

  /// <summary>
  /// The apply lambda is static, so it cannot capture anything. Per-call data reaches it only
  /// through the payload argument, which here is the UpdateText method itself. GetOnScreenTexts
  /// supplies the on-screen count for text.
  /// </summary>
  private void RedrawTextVector(VectorID id, ILabelDefinition text)
    => InternalRedrawVector<ILabelDefinition, Action<Shape, ILabelDefinition, Matrix3x3D>>(id, text,
      static () =>
        InitializeText(),
      static (shape, label, payload, transform) => payload(shape, label, transform),
      UpdateText,
      GetOnScreenTexts);

  /// <summary>
  /// Same wiring as the single-label overload, but the whole label list is passed with the same
  /// generic arguments, so UpdateText, which takes one label, is reused.
  /// </summary>
  private void RedrawTextVector(VectorID id, IReadOnlyList<ILabelDefinition> text)
    => InternalRedrawVector<ILabelDefinition, Action<Shape, ILabelDefinition, Matrix3x3D>>(id, text,
      static () =>
        InitializeText(),
      static (shape, label, payload, transform) => payload(shape, label, transform),
      UpdateText,
      GetOnScreenTexts);

  /// <summary>
  /// The cast is checked first, so a non-text shape throws ArgumentException before either property
  /// is set. The data transform is stored alongside the label rather than applied to it.
  /// </summary>
  private static void UpdateText(Shape shape, ILabelDefinition text, Matrix3x3D transform)
  {
    if (shape is not TextShape textShape)
      throw new ArgumentException("Type mismatch.");

    textShape.DataTransform = transform;
    textShape.Label = text;
  }

  private void RedrawPointVector(VectorID id, Point pt)
  {
    // The point size is read before the call and carried in the payload tuple, because the static
    // lambdas below cannot capture locals.
    int pointSize = _vectorData[id].Symbology.PointSize;

    // The single point is wrapped in a one-element CompactList so it takes the list path. The last
    // delegate ignores both arguments and always reports 1, where the text redraw uses
    // GetOnScreenTexts.
    InternalRedrawVector<IReadOnlyList<Point>, (Action<Shape, IReadOnlyList<Point>, int, Matrix3x3D>, int)>(id,
      new CompactList<Point>(pt),
      static () => InitializeEllipseCollection(),
      static (shape, pts, payload, transform) => payload.Item1(shape, pts, payload.Item2, transform),
      (UpdateEllipses, pointSize),
      static (_, _) => 1);
  }

  /// <summary>
  /// Keeping the list as a generic T, rather than the interface type, lets a struct list be passed
  /// without boxing. Method group conversion to Action&lt;Shape, T, int, Matrix3x3D&gt; picks the
  /// single-list UpdateEllipses overload.
  /// </summary>
  private void RedrawPointVector<T>(VectorID id, T points) where T : IReadOnlyList<Point>
  {
    int pointSize = _vectorData[id].Symbology.PointSize;

    InternalRedrawVector<T, (Action<Shape, T, int, Matrix3x3D>, int)>(id, points,
      static () => InitializeEllipseCollection(),
      static (shape, pts, payload, transform) => payload.Item1(shape, pts, payload.Item2, transform),
      (UpdateEllipses, pointSize),
      static (_, _) => 1);
  }

  /// <summary>
  /// Here the payload delegate type binds UpdateEllipses to the overload that flattens a list of
  /// point lists into one collection.
  /// </summary>
  private void RedrawPointVector<T>(VectorID id, IReadOnlyList<T> points) where T : IReadOnlyList<Point>
  {
    int pointSize = _vectorData[id].Symbology.PointSize;

    InternalRedrawVector<IReadOnlyList<T>, (Action<Shape, IReadOnlyList<T>, int, Matrix3x3D>, int)>(id, points,
      static () => InitializeEllipseCollection(),
      static (shapes, b, payload, transform) => payload.Item1(shapes, b, payload.Item2, transform),
      (UpdateEllipses, pointSize),
      static (_, _) => 1);
  }

  /// <summary>
  /// The Memory&lt;Point&gt; payload binds to the span-based UpdateEllipses, which copies without
  /// going through list indexers.
  /// </summary>
  private void RedrawPointVector(VectorID id, Memory<Point> pts)
  {
    int pointSize = _vectorData[id].Symbology.PointSize;

    InternalRedrawVector<Memory<Point>, (Action<Shape, Memory<Point>, int, Matrix3x3D>, int)>(id, pts,
      static () => InitializeEllipseCollection(),
      static (shapes, points, payload, transform) => payload.Item1(shapes, points, payload.Item2, transform),
      (UpdateEllipses, pointSize),
      static (_, _) => 1);
  }

  /// <summary>
  /// Width and Height both take pointSize, so every marker is a circle of that size. For example,
  /// pointSize 6 with 3 points gives three 6 by 6 ellipses at the transformed positions.
  /// </summary>
  private static void UpdateEllipses(Shape shape, Memory<Point> pts, int pointSize, Matrix3x3D transform)
  {
    if (shape is not ContiguousEllipseCollection shapeCollection)
      throw new ArgumentException("Type mismatch.");

    shapeCollection.Width = pointSize;
    shapeCollection.Height = pointSize;
    // The copy loop depends on ClearAndInitialize leaving Points at least pts.Length long; if it
    // is shorter, indexing dest throws.
    shapeCollection.ClearAndInitialize(pts.Length);

    // Both spans are taken once, before the loop, so the Memory-to-Span conversion is not repeated
    // for every point.
    Span<Point> src = pts.Span;
    Span<Point> dest = shapeCollection.Points.Span;
    for (int i = 0; i < pts.Length; i++)
      dest[i] = transform.Transform(src[i]);
  }

  /// <summary>
  /// The single list is wrapped as a one-element CompactList&lt;T&gt;. Naming T explicitly makes
  /// the call resolve to the IReadOnlyList&lt;T&gt; overload, so that overload's flattening code
  /// also handles this case.
  /// </summary>
  private static void UpdateEllipses<T>(Shape shape, T pts, int pointSize, Matrix3x3D transform)
    where T : IReadOnlyList<Point>
  {
    UpdateEllipses<T>(shape, new CompactList<T>(pts), pointSize, transform);
  }

  private static void UpdateEllipses<T>(Shape shape, IReadOnlyList<T> ellipseSets, int pointSize,
    Matrix3x3D transform)
    where T : IReadOnlyList<Point>
  {
    if (shape is not ContiguousEllipseCollection shapeCollection)
      throw new ArgumentException("Type mismatch.");

    shapeCollection.Width = pointSize;
    shapeCollection.Height = pointSize;

    // A first pass sums the set sizes so the collection is sized once before any writes. For
    // example, sets of 2 and 3 points give totalPoints 5. An empty outer list gives 0 and no
    // writes at all.
    int totalPoints = 0;
    for (int i = 0; i < ellipseSets.Count; i++)
      totalPoints += ellipseSets[i].Count;
    shapeCollection.ClearAndInitialize(totalPoints);

    Span<Point> dest = shapeCollection.Points.Span;
    // n is a running write index across all sets, so points keep their set-by-set order. In the
    // 2-and-3 example, the first set fills slots 0 and 1 and the second fills slots 2 to 4.
    int n = 0;
    for (int i = 0; i < ellipseSets.Count; i++)
    {
      T collection = ellipseSets[i];
      for (int j = 0; j < collection.Count; j++)
        dest[n++] = transform.Transform(collection[j]);
    }
  }

  private void RedrawSegmentVector(VectorID id, Point point)
  {
    throw new NotImplementedException();
  }

  private void RedrawSegmentVector(VectorID id, IReadOnlyList<Point> points)
  {
    throw new NotImplementedException();
  }

  private void RedrawSegmentVector(VectorID id, double x, double y)
  {
    throw new NotImplementedException();
  }

  private void RedrawSegmentVector(VectorID id, IReadOnlyList<double> xs, IReadOnlyList<double> ys)
  {
    throw new NotImplementedException();
  }

  /// <summary>
  /// This form of InternalRedrawVector takes no payload: UpdateSegment is passed directly as the
  /// apply step, and GetOnScreenSegments gives the on-screen count.
  /// </summary>
  private void RedrawSegmentVector(VectorID id, Segment seg)
    => InternalRedrawVector(id, seg,
      static () => InitializeSegment(),
      UpdateSegment,
      GetOnScreenSegments);

  #endregion
}
