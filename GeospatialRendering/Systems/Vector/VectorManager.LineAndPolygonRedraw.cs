/*
 * Redraws segment, polyline, polygon and multi-part polygon vectors by passing
 * InternalRedrawVector an initializer, an updater and an on-screen callback for each shape kind.
 * Each updater checks the shape's concrete type and throws ArgumentException on a mismatch. It
 * then loads the source geometry into the shape and maps the shape's stored points through the
 * given matrix in place. The single-item updater overloads wrap their argument in a CompactList
 * and defer to the list form. Where no GetOnScreen method is used, the callback ignores its
 * arguments and returns 1.
 */
#nullable enable
using System;
using System.Collections.Generic;
using Geospatial.Vectors;
using Utility.DataStructures;
using Geospatial.Rasters.Convolution;

namespace Geospatial.Rendering.Systems.Vector;

public partial class VectorManager<
    VectorCanvas,
    Shape,
    ContiguousPolygonCollection,
    ContiguousMultiPolygonCollection,
    SegmentShape,
    ContiguousLineCollection,
    ContiguousEllipseCollection,
    TextShape,
    VectorGroup,
    TransformSystem>
{
    /// <summary>
    /// Segments get their own initializer, updater and on-screen filter, GetOnScreenSegments,
    /// unlike the polyline paths, which report a constant.
    /// </summary>
    private void RedrawSegmentVector<T>(VectorID id, T segments) where T : IReadOnlyList<Segment>
    {
        InternalRedrawVector(id,
            segments,
            InitializeSegment,
            UpdateSegment,
            GetOnScreenSegments);
    }

    /// <summary>
    /// Lists of lines are drawn as the segments of all of them.
    /// </summary>
    private void RedrawSegmentVector<T>(VectorID id, IReadOnlyList<T> lines) where T : IReadOnlyList<Segment>
        => RedrawSegmentVector(id, lines.SelectMany(l => l).ToList());

    /// <summary>
    /// The shape handed back by InternalRedrawVector must be the SegmentShape made by
    /// InitializeSegment; any other shape type throws.
    /// </summary>
    private static void UpdateSegment(Shape shape, Segment segment, Matrix3x3D transform)
    {
        if (shape is not SegmentShape sshape) throw new ArgumentException("Type mismatch.");
        // Both endpoints go through the same matrix, so the stored segment is always in
        // transformed coordinates and the source segment is left unchanged.
        var seg = new Segment(transform.Transform(segment.A), transform.Transform(segment.B));
        sshape.Segment = seg;
    }

    private void RedrawLineVector<T>(VectorID id, T line) where T : Polyline
    {
        InternalRedrawVector(id,
            line,
            InitializePolylineCollection,
            UpdatePolylineCollection,
            (val, ext)=>1);
    }

    private void RedrawLineVector<T>(VectorID id, IReadOnlyList<T> lines) where T : IReadOnlyList<Point>
    {
        
        InternalRedrawVector<T>(id,
            lines,
            InitializePolylineCollection,
            UpdatePolylineCollection,
            (val, ext) => 1);
    }

    private void RedrawLineVector(VectorID id, IReadOnlyList<Memory<Point>> lines)
    {
        
        InternalRedrawVector<Memory<Point>>(id,
            lines,
            InitializePolylineCollection,
            UpdatePolylineCollection,
            (val, ext) => 1);
    }

    private void RedrawLineVector(VectorID id, Memory<Point> line)
    {

        InternalRedrawVector(id,
            line,
            InitializePolylineCollection,
            UpdatePolylineCollection,
            (val, ext) => 1);
    }

    /// <summary>
    /// A lone polyline becomes a one-element CompactList, so SetLines and the transform loop exist
    /// only in the list overload.
    /// </summary>
    private static void UpdatePolylineCollection<T>(Shape shape, T pl, Matrix3x3D transform) where T : IReadOnlyList<Point>
    {
        UpdatePolylineCollection(shape, new CompactList<T>((T)pl), transform);
    }

    private static void UpdatePolylineCollection<T>(Shape shape, IReadOnlyList<T> pl, Matrix3x3D transform) where T : IReadOnlyList<Point>
    {
        if (shape is not ContiguousLineCollection lineCollection) throw new ArgumentException("Type mismatch");
        // SetLines must run first: it fixes the contents of Lines and PointCount, and the loop
        // below reads both.
        lineCollection.SetLines(pl);
        var pts = lineCollection.Lines.Span;
        // Only the first PointCount entries of the Lines span are transformed. With two lines of 3
        // and 4 points and PointCount 7, indices 0 to 6 are mapped.
        for (int i = 0; i < lineCollection.PointCount; i++)
        {
            pts[i] = transform.Transform(pts[i]);
        }
    }

    private static void UpdatePolylineCollection(Shape shape, Memory<Point> pl, Matrix3x3D transform)
    {
        UpdatePolylineCollection(shape, new CompactList<Memory<Point>>(pl), transform);
    }

    

    /// <summary>
    /// Same steps as the generic list overload, but for lines held as Memory&lt;Point&gt;.
    /// </summary>
    private static void UpdatePolylineCollection(Shape shape, IReadOnlyList<Memory<Point>> pl, Matrix3x3D transform)
    {
        if (shape is not ContiguousLineCollection lineCollection) throw new ArgumentException("Type mismatch");
        lineCollection.SetLines(pl);
        var pts = lineCollection.Lines.Span;
        for (int i = 0; i < lineCollection.PointCount; i++)
        {
            pts[i] = transform.Transform(pts[i]);
        }
    }

    /// <summary>
    /// Polygons reuse the polyline updater, so the collection from InitializePolygonCollection must
    /// satisfy the ContiguousLineCollection check.
    /// </summary>
    private void RedrawPolygonVector<T>(VectorID id, T t) where T : Polygon
    {
        InternalRedrawVector(id,
            t,
            InitializePolygonCollection,
            UpdatePolylineCollection,
            GetOnScreenPolygons);

    }

    private void RedrawPolygonVector<T>(VectorID id, IReadOnlyList<T> polygons) where T : Polygon
    {
        InternalRedrawVector(id,
            polygons,
            InitializePolygonCollection,
            UpdatePolylineCollection,
            GetOnScreenPolygons);

    }

    /// <summary>
    /// Unlike the Polygon overloads, raw Memory&lt;Point&gt; polygons skip GetOnScreenPolygons and
    /// use the constant callback.
    /// </summary>
    private void RedrawPolygonVector(VectorID id, IReadOnlyList<Memory<Point>> polygons)
    {
        InternalRedrawVector<Memory<Point>>(id,
            polygons,
            InitializePolygonCollection,
            UpdatePolylineCollection,
            (mem, ext)=>1);

    }

    private void RedrawComplexPolygonVector<T>(VectorID id, T t) where T : ComplexPolygon
    {
        InternalRedrawVector(id,
            t,
            InitializeComplexPolygonCollection,
            UpdateComplexPolygons,
            (pl, ext)=>1);
    }

    private void RedrawComplexPolygonVector<T>(VectorID id, IReadOnlyList<T> polygons) where T : ComplexPolygon
    {
        InternalRedrawVector<T>(id,
            polygons,
            InitializeComplexPolygonCollection,
            UpdateComplexPolygons,
            (pl, ext) => 1);
    }

    private void RedrawComplexPolygonVector(VectorID id, IReadOnlyList<ImmutableMultiPartPolygon> polygons)
    {
        // Only the first point of the first polygon is checked; a NaN X there rejects the whole
        // batch before any shape is touched. An empty list skips the check and reaches the empty
        // case in UpdateComplexPolygons.
        if (polygons.Count > 0)
        {
            var p0 = polygons[0];
            if (double.IsNaN(p0.Points.Span[0].X))
                throw new InvalidOperationException("Trying to set bad polygon data");
        }
        InternalRedrawVector(id,
            polygons,
            InitializeComplexPolygonCollection,
            UpdateComplexPolygons,
            (pl, ext) => 1);
    }

    private static void UpdateComplexPolygons(Shape shape, IReadOnlyList<ImmutableMultiPartPolygon> pl, Matrix3x3D transform)
    {
        if (shape is not ContiguousMultiPolygonCollection complexPolygon) throw new ArgumentException("Type mismatch.");
        // An empty input stores a fresh empty CompactList and returns before the Points span is
        // read.
        if (pl.Count == 0)
        {
            complexPolygon.SetComplexPolygons(new CompactList<ImmutableMultiPartPolygon>());
            return;
        }
        complexPolygon.SetComplexPolygons(pl);
        var pts = complexPolygon.Points.Span;
        // Every stored point up to PointCount is mapped in place. For example, PointCount 5
        // transforms indices 0 to 4 across all parts of all polygons.
        for (int i = 0; i < complexPolygon.PointCount; i++)
        {
            var pt = pts[i];
            pts[i] = transform.Transform(pt);
        }
    }

    /// <summary>
    /// A single ComplexPolygon is wrapped in a one-element CompactList and passed to the list
    /// overload.
    /// </summary>
    private static void UpdateComplexPolygons(Shape shape, ComplexPolygon pl, Matrix3x3D transform)
    {
        UpdateComplexPolygons(shape, new CompactList<ComplexPolygon>(pl), transform);
    }
}
