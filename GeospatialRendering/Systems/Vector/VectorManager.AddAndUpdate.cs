/*
 * Creates vectors and replaces their geometry for the generic vector manager. Each public
 * AddVector overload only switches on the requested VectorType and forwards to a typed Add method.
 * InternalAddVector issues the next id, attaches a new group to the root canvas and registers its
 * VectorIDData in _vectorData. Each Update overload first converts its input into the form the
 * target type is redrawn from, caches that value with UpdateCachedData, then passes the same value
 * to the matching Redraw method. The Initialize helpers take shapes and groups from static pools
 * when VectorManagerOptions.USE_VECTOR_POOLING is set and reset what a reused object may still
 * carry; otherwise they construct new ones.
 */
using Geospatial.Drawing;
using Geospatial.GeometryMath;
using Geospatial.Rendering.Systems.Vector.Shapes;
using Geospatial.Systems.Shapes;
using Geospatial.Vectors;
using System.Runtime.CompilerServices;
using Utility.Memory;
using Utility.Metadata;
using Utility.VisualElements;
using Point = Geospatial.Vectors.Point;

namespace Geospatial.Rendering.Systems.Vector
{
    public partial class VectorManager<VectorCanvas, Shape, ContiguousPolygonCollection, ContiguousMultiPolygonCollection, SegmentShape, ContiguousLineCollection, ContiguousEllipseCollection, TextShape, VectorGroup, TransformSystem>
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
        #region Add Vectors
        /// <summary>
        /// The switch goes by the target type, not by the input's shape, so one point can become a
        /// point, segment, line or polygon vector. Any other type, such as ComplexPolygon, reaches
        /// the discard arm and throws NotImplementedException.
        /// </summary>
        public VectorID AddVector(Point point, VectorSymbology symbology, VectorType type = VectorType.Point) => type switch
        {
            VectorType.Point => AddPointVector(point, symbology),
            VectorType.Segment => AddSegmentVector(point, symbology),
            VectorType.Line => AddLineVector(point, symbology),
            VectorType.Polygon => AddPolygonVector(point, symbology),
            _ => throw new NotImplementedException(),
        };

        /// <summary>
        /// Same dispatch for a list of points. With the default VectorType.Point, a caller that
        /// passes no type gets one point vector that holds every point in the list under a single
        /// id.
        /// </summary>
        public VectorID AddVector(IReadOnlyList<Point> points, VectorSymbology symbology, VectorType type = VectorType.Point) => type switch
        {
            VectorType.Point => AddPointVector(points, symbology),
            VectorType.Segment => AddSegmentVector(points, symbology),
            VectorType.Line => AddLineVector(points, symbology),
            VectorType.Polygon => AddPolygonVector(points, symbology),
            _ => throw new NotImplementedException(),
        };

        /// <summary>
        /// Coordinate form of the single-point overload; the x, y pair is forwarded unchanged and
        /// the typed Add method builds the point from it.
        /// </summary>
        public VectorID AddVector(double x, double y, VectorSymbology symbology, VectorType type = VectorType.Point) => type switch
        {
            VectorType.Point => AddPointVector(x, y, symbology),
            VectorType.Segment => AddSegmentVector(x, y, symbology),
            VectorType.Line => AddLineVector(x, y, symbology),
            VectorType.Polygon => AddPolygonVector(x, y, symbology),
            _ => throw new NotImplementedException(),
        };

        /// <summary>
        /// xs and ys are forwarded as two separate lists; pairing them by index is left to the
        /// typed Add methods.
        /// </summary>
        public VectorID AddVector(IReadOnlyList<double> xs, IReadOnlyList<double> ys, VectorSymbology symbology, VectorType type = VectorType.Point) => type switch
        {
            VectorType.Point => AddPointVector(xs, ys, symbology),
            VectorType.Segment => AddSegmentVector(xs, ys, symbology),
            VectorType.Line => AddLineVector(xs, ys, symbology),
            VectorType.Polygon => AddPolygonVector(xs, ys, symbology),
            _ => throw new NotImplementedException(),
        };

        /// <summary>
        /// A segment can be shown as points or as a segment. Asking for a line or polygon throws
        /// NotSupportedException, which a caller can tell apart from the NotImplementedException
        /// thrown for any type outside the four listed.
        /// </summary>
        public VectorID AddVector(Segment seg, VectorSymbology symbology, VectorType type = VectorType.Segment) => type switch
        {
            VectorType.Point => AddPointVector(seg, symbology),
            VectorType.Segment => AddSegmentVector(seg, symbology),
            VectorType.Line => throw new NotSupportedException(),
            VectorType.Polygon => throw new NotSupportedException(),
            _ => throw new NotImplementedException(),
        };

        /// <summary>
        /// List form of the segment dispatch, with the same split: NotSupportedException for line
        /// and polygon, NotImplementedException for anything else.
        /// </summary>
        public VectorID AddVector(IReadOnlyList<Segment> segments, VectorSymbology symbology, VectorType type = VectorType.Segment) => type switch
        {
            VectorType.Point => AddPointVector(segments, symbology),
            VectorType.Segment => AddSegmentVector(segments, symbology),
            VectorType.Line => throw new NotSupportedException(),
            VectorType.Polygon => throw new NotSupportedException(),
            _ => throw new NotImplementedException(),
        };

        /// <summary>
        /// A polyline may be drawn as points, as segments, as the line itself or as a polygon; Line
        /// is the default target.
        /// </summary>
        public VectorID AddVector(Polyline pl, VectorSymbology symbology, VectorType type = VectorType.Line) => type switch
        {
            VectorType.Point => AddPointVector(pl, symbology),
            VectorType.Segment => AddSegmentVector(pl, symbology),
            VectorType.Line => AddLineVector(pl, symbology),
            VectorType.Polygon => AddPolygonVector(pl, symbology),
            _ => throw new NotImplementedException(),
        };

        /// <summary>
        /// The whole list goes to the typed method in one call, and one VectorID comes back, so
        /// every polyline in the list belongs to the same vector.
        /// </summary>
        public VectorID AddVector(IReadOnlyList<Polyline> lines, VectorSymbology symbology, VectorType type = VectorType.Line) => type switch
        {
            VectorType.Point => AddPointVector(lines, symbology),
            VectorType.Segment => AddSegmentVector(lines, symbology),
            VectorType.Line => AddLineVector(lines, symbology),
            VectorType.Polygon => AddPolygonVector(lines, symbology),
            _ => throw new NotImplementedException(),
        };

        /// <summary>
        /// Polygons default to VectorType.Polygon but can also be shown as their points, their
        /// segments or their outline as a line.
        /// </summary>
        public VectorID AddVector(Polygon polygon, VectorSymbology symbology, VectorType type = VectorType.Polygon) => type switch
        {
            VectorType.Point => AddPointVector(polygon, symbology),
            VectorType.Segment => AddSegmentVector(polygon, symbology),
            VectorType.Line => AddLineVector(polygon, symbology),
            VectorType.Polygon => AddPolygonVector(polygon, symbology),
            _ => throw new NotImplementedException(),
        };

        public VectorID AddVector(IReadOnlyList<Polygon> polygons, VectorSymbology symbology, VectorType type = VectorType.Polygon) => type switch
        {
            VectorType.Point => AddPointVector(polygons, symbology),
            VectorType.Segment => AddSegmentVector(polygons, symbology),
            VectorType.Line => AddLineVector(polygons, symbology),
            VectorType.Polygon => AddPolygonVector(polygons, symbology),
            _ => throw new NotImplementedException(),
        };

        /// <summary>
        /// A complex polygon accepts only the ComplexPolygon target; any other type throws
        /// NotImplementedException.
        /// </summary>
        public VectorID AddVector(ComplexPolygon polygon, VectorSymbology symbology, VectorType type = VectorType.ComplexPolygon) => type switch
        {
            VectorType.ComplexPolygon => AddComplexPolygonVector(polygon, symbology),
            _ => throw new NotImplementedException(),
        };

        public VectorID AddVector(IReadOnlyList<ComplexPolygon> polygons, VectorSymbology symbology, VectorType type = VectorType.ComplexPolygon) => type switch
        {
            VectorType.ComplexPolygon => AddComplexPolygonVector(polygons, symbology),
            _ => throw new NotImplementedException(),
        };

        /// <summary>
        /// Each Memory&lt;Point&gt; in the list is one run of vertices. Only Line and Polygon are
        /// accepted, so asking for points or segments throws NotImplementedException.
        /// </summary>
        public VectorID AddVector(IReadOnlyList<Memory<Point>> lines, VectorSymbology symbology, VectorType type = VectorType.Line) => type switch
        {
            VectorType.Line => AddLineVector(lines, symbology),
            VectorType.Polygon => AddPolygonVector(lines, symbology),
            _ => throw new NotImplementedException(),
        };

        /// <summary>
        /// A single Memory&lt;Point&gt; can be shown as points or as a line; Segment and Polygon
        /// throw NotImplementedException here.
        /// </summary>
        public VectorID AddVector(Memory<Point> line, VectorSymbology symbology, VectorType type = VectorType.Line) => type switch
        {
            VectorType.Point => AddPointVector(line, symbology),
            VectorType.Line => AddLineVector(line, symbology),
            _ => throw new NotImplementedException(),
        };

        /// <summary>
        /// Lists of ImmutableMultiPartPolygon share the ComplexPolygon path and accept no other
        /// type.
        /// </summary>
        public VectorID AddVector(IReadOnlyList<ImmutableMultiPartPolygon> polygon, VectorSymbology symbology, VectorType type = VectorType.ComplexPolygon) => type switch
        {
            VectorType.ComplexPolygon => AddComplexPolygonVector(polygon, symbology),
            _ => throw new NotImplementedException(),
        };

        /// <summary>
        /// Creates the bookkeeping for a new vector that has no shapes yet: an id, a group, its
        /// VectorIDData entry and the group's place in the root canvas. The returned id is the key
        /// later passed to the Update and Redraw methods.
        /// </summary>
        private VectorID InternalAddVector(VectorSymbology symbology, VectorType type)
        {
            // Pre-increment, so each call returns one more than the id issued before it and the
            // counter always equals the last id handed out. Example: with _vecIdCount at 4, this
            // call issues id 5 and leaves the counter at 5.
            long index = ++_vecIdCount;

            // Each vector gets its own group; its shapes are later added to this group through
            // AddShapeToScreen.
            var canvas = InitializeVectorGroup();
            
            { // Setup VectorIDData
                var data = new VectorIDData<Shape, VectorGroup>((VectorID)index, symbology, canvas, type, 1);
                // The entry is stored under the new id before SetVectorZIndex and UpdateSymbology
                // run, because SetVectorZIndex is given only the id.
                _vectorData[(VectorID)index] = data;
                // The group joins the root canvas here, once per vector, while it still holds no
                // shapes.
                _canvas.AddChild(canvas);

                // Applies the z-index the new VectorIDData starts with, so the group's drawing
                // order is set before any shape is added to it.
                SetVectorZIndex((VectorID)index, data.ZIndex);
                // Symbology is applied after the z-index, using the same symbology object the data
                // was built with.
                UpdateSymbology(data, symbology);
            }

            return (VectorID)index;
        }

        /// <summary>
        /// The count rises by one on each call, whether or not the shape was already in the group,
        /// so each shape must go through here only once.
        /// </summary>
        private void AddShapeToScreen(VectorIDData<Shape, VectorGroup> data, Shape shape)
        {
            data.Group.AddShape(shape);
            ++_onscreenShapeCount;
        }
        #endregion

        #region Initialization Methods
        /// <summary>
        /// A pooled text shape may still carry the label from its last use, so Label is cleared
        /// before it is returned; a newly constructed one needs no reset.
        /// </summary>
        private static TextShape InitializeText()
        {
            if (VectorManagerOptions.USE_VECTOR_POOLING)
            {
                var resource = _textPool.Acquire();
                resource.Label = null;
                return resource;
            }
            else
            {
                return new();
            }
        }

        private static VectorGroup InitializeVectorGroup()
        {
            if (VectorManagerOptions.USE_VECTOR_POOLING)
            {
                // On a reused group only ClipExtent is reset; any other state the group carried is
                // returned as it was.
                var resource = _vectorGroupPool.Acquire();

                // Override the VisualElement defaults for VectorCanvas elements
                resource.ClipExtent = Memory<Point>.Empty;

                return resource;
            }
            else
            {
                // Without pooling, the new() constraint on VectorGroup supplies a fresh instance,
                // which keeps its own ClipExtent default instead of the empty one set on the
                // pooled path.
                return new();
            }
        }

        /// <summary>
        /// A pooled ellipse collection has its internal resources released before reuse, so
        /// ellipses from a previous vector are not carried into the new one.
        /// </summary>
        private static ContiguousEllipseCollection InitializeEllipseCollection()
        {
            if (VectorManagerOptions.USE_VECTOR_POOLING)
            {
                var resource = _ellipseCollectionPool.Acquire();
                resource.DisposeInternalResources();
                return resource;
            }
            else
            {
                return new();
            }
        }

        private static SegmentShape InitializeSegment()
        {
            if (VectorManagerOptions.USE_VECTOR_POOLING)
            {
                // Segments are returned from the pool as acquired, with no reset; any old
                // endpoints stay until the caller sets new ones.
                return _segmentPool.Acquire();
            }
            else
            {
                return new();
            }
        }

        private static ContiguousLineCollection InitializePolylineCollection()
        {
            if (VectorManagerOptions.USE_VECTOR_POOLING)
            {
                // Same reset as the ellipse pool: DisposeInternalResources runs on each pooled
                // line collection before it is handed out.
                var resource = _lineCollectionPool.Acquire();
                resource.DisposeInternalResources();
                return resource;
            }
            else
            {
                return new();
            }
        }

        private static ContiguousPolygonCollection InitializePolygonCollection()
        {
            if (VectorManagerOptions.USE_VECTOR_POOLING)
            {
                // Pooled polygon collections get the same DisposeInternalResources reset before
                // reuse.
                var resource = _polygonCollectionPool.Acquire();
                resource.DisposeInternalResources();
                return resource;
            }
            else
            {
                return new();
            }
        }

        private static ContiguousMultiPolygonCollection InitializeComplexPolygonCollection()
        {
            if (VectorManagerOptions.USE_VECTOR_POOLING)
            {
                // The multi-polygon pool follows the same pattern, resetting each collection
                // before it is returned.
                var resource = _complexPolygonCollectionPool.Acquire();
                resource.DisposeInternalResources();
                return resource;
            }
            else
            {
                return new();
            }
        }
        #endregion

        #region Update Vectors

        #region Update Text Vector
        /// <summary>
        /// Every Update method keeps one order: cache first, then redraw with the very same value,
        /// so the cached geometry and the drawn geometry are the same object.
        /// </summary>
        public void UpdateTextVector(VectorID id, ILabelDefinition text)
        {
            UpdateCachedData(id, text);
            RedrawTextVector(id, text);
        }

        public void UpdateTextVector(VectorID id, IReadOnlyList<ILabelDefinition> text)
        {
            UpdateCachedData(id, text);
            RedrawTextVector(id, text);
        }
        #endregion

        #region Update Point Vector
        public void UpdatePointVector(VectorID id, Point pt)
        {
            UpdateCachedData(id, pt);
            RedrawPointVector(id, pt);
        }

        public void UpdatePointVector(VectorID id, IReadOnlyList<Point> points)
        {
            UpdateCachedData(id, points);
            RedrawPointVector(id, points);
        }

        /// <summary>
        /// The coordinates become one Point before caching, so the cache holds a point and not the
        /// raw pair.
        /// </summary>
        public void UpdatePointVector(VectorID id, double x, double y)
        {
            var pt = new Point(x, y);
            UpdateCachedData(id, pt);
            RedrawPointVector(id, pt);
        }

        /// <summary>
        /// PointCollection pairs xs and ys; the same collection object is both cached and drawn.
        /// </summary>
        public void UpdatePointVector(VectorID id, IReadOnlyList<double> xs, IReadOnlyList<double> ys)
        {
            var points = new PointCollection(xs, ys);
            UpdateCachedData(id, points);
            RedrawPointVector(id, points);
        }

        /// <summary>
        /// A segment shown as points is its two end points; they are cached as points, since a
        /// point vector is redrawn from points.
        /// </summary>
        public void UpdatePointVector(VectorID id, Segment seg)
        {
            var pts = new[] { seg.A, seg.B };
            UpdateCachedData(id, pts);
            RedrawPointVector(id, pts);
        }

        public void UpdatePointVector(VectorID id, IReadOnlyList<Segment> segments)
        {
            // Each segment adds A then B, so shared endpoints appear twice. Example: segments
            // (0,0)-(1,0) and (1,0)-(1,1) give the four points (0,0), (1,0), (1,0), (1,1); an
            // empty list gives an empty point list.
            var pts = segments.SelectMany(s => new[] { s.A, s.B }).ToList();
            UpdateCachedData(id, pts);
            RedrawPointVector(id, pts);
        }

        public void UpdatePointVector(VectorID id, Polyline line)
        {
            UpdateCachedData(id, line);
            RedrawPointVector(id, line);
        }

        public void UpdatePointVector(VectorID id, IReadOnlyList<Polyline> lines)
        {
            UpdateCachedData(id, lines);
            RedrawPointVector(id, lines);
        }

        public void UpdatePointVector(VectorID id, Polygon polygon)
        {
            UpdateCachedData(id, polygon);
            RedrawPointVector(id, polygon);
        }

        public void UpdatePointVector(VectorID id, Memory<Point> pts)
        {
            UpdateCachedData(id, pts);
            RedrawPointVector(id, pts);
        }

        public void UpdatePointVector(VectorID id, IReadOnlyList<Polygon> polygons)
        {
            UpdateCachedData(id, polygons);
            RedrawPointVector(id, polygons);
        }
        #endregion

        #region Update Segment Vector
        public void UpdateSegmentVector(VectorID id, Point point)
        {
            UpdateCachedData(id, point);
            RedrawSegmentVector(id, point);
        }

        public void UpdateSegmentVector(VectorID id, IReadOnlyList<Point> points)
        {
            UpdateCachedData(id, points);
            RedrawSegmentVector(id, points);
        }

        public void UpdateSegmentVector(VectorID id, double x, double y)
        {
            var pt = new Point(x, y);
            UpdateCachedData(id, pt);
            RedrawSegmentVector(id, pt);
        }

        public void UpdateSegmentVector(VectorID id, IReadOnlyList<double> xs, IReadOnlyList<double> ys)
        {
            var points = new PointCollection(xs, ys);
            UpdateCachedData(id, points);
            // The cast selects the IReadOnlyList<Point> overload of RedrawSegmentVector, so the
            // collection is drawn as a list of points.
            RedrawSegmentVector(id, (IReadOnlyList<Point>)points);
        }

        public void UpdateSegmentVector(VectorID id, Segment seg)
        {
            UpdateCachedData(id, seg);
            RedrawSegmentVector(id, seg);
        }

        public void UpdateSegmentVector(VectorID id, IReadOnlyList<Segment> segments)
        {
            UpdateCachedData(id, segments);
            RedrawSegmentVector(id, segments);
        }

        public void UpdateSegmentVector(VectorID id, Polyline pl)
        {
            UpdateCachedData(id, pl);
            RedrawSegmentVector(id, pl);
        }

        public void UpdateSegmentVector(VectorID id, IReadOnlyList<Polyline> polylines)
        {
            UpdateCachedData(id, polylines);
            RedrawSegmentVector(id, polylines);
        }

        public void UpdateSegmentVector(VectorID id, Polygon poly)
        {
            UpdateCachedData(id, poly);
            RedrawSegmentVector(id, poly);
        }

        public void UpdateSegmentVector(VectorID id, IReadOnlyList<Polygon> polygons)
        {
            UpdateCachedData(id, polygons);
            RedrawSegmentVector(id, polygons);
        }

        #endregion

        #region Update Line Vector
        public void UpdateLineVector(VectorID id, Point pt)
        {
            // Line vectors are cached and redrawn as a Polyline, so a single point becomes a
            // polyline with one vertex.
            var line = new Polyline();
            line.Add(pt);
            UpdateCachedData(id, line);
            RedrawLineVector(id, line);
        }

        public void UpdateLineVector(VectorID id, IReadOnlyList<Point> points)
        {
            // The caller's list is wrapped in a new Polyline before caching, so the cache holds a
            // Polyline rather than the list itself.
            var line = new Polyline(points);
            UpdateCachedData(id, line);
            RedrawLineVector(id, line);
        }

        public void UpdateLineVector(VectorID id, double x, double y)
        {
            var line = new Polyline();
            line.Add(new Point(x, y));
            UpdateCachedData(id, line);
            RedrawLineVector(id, line);
        }

        public void UpdateLineVector(VectorID id, IReadOnlyList<double> xs, IReadOnlyList<double> ys)
        {
            // CreateWithBuffer builds the polyline over the PointCollection made from xs and ys,
            // which is then cached and drawn.
            var line = Polyline.CreateWithBuffer(new PointCollection(xs, ys));
            UpdateCachedData(id, line);
            RedrawLineVector(id, line);
        }

        public void UpdateLineVector(VectorID id, Polyline line)
        {
            UpdateCachedData(id, line);
            RedrawLineVector(id, line);
        }

        public void UpdateLineVector(VectorID id, IReadOnlyList<Polyline> lines)
        {
            UpdateCachedData(id, lines);
            RedrawLineVector(id, lines);
        }

        public void UpdateLineVector(VectorID id, Polygon polygon)
        {
            UpdateCachedData(id, polygon);
            RedrawLineVector(id, polygon);
        }

        public void UpdateLineVector(VectorID id, IReadOnlyList<Polygon> polygons)
        {
            UpdateCachedData(id, polygons);
            RedrawLineVector(id, polygons);
        }

        public void UpdateLineVector(VectorID id, IReadOnlyList<Memory<Point>> lines)
        {
            UpdateCachedData(id, lines);
            RedrawLineVector(id, lines);
        }

        public void UpdateLineVector(VectorID id, Memory<Point> line)
        {
            UpdateCachedData(id, line);
            RedrawLineVector(id, line);
        }
        #endregion

        #region Update Polygon Vector
        public void UpdatePolygonVector(VectorID id, Point point)
        {
            // A single point becomes a Polygon with one vertex, the form polygon vectors are
            // cached in.
            var polygon = new Polygon();
            polygon.Add(point);
            UpdateCachedData(id, polygon);
            RedrawPolygonVector(id, polygon);
        }

        public void UpdatePolygonVector(VectorID id, IReadOnlyList<Point> points)
        {
            var polygon = new Polygon(points);
            UpdateCachedData(id, polygon);
            RedrawPolygonVector(id, polygon);
        }

        public void UpdatePolygonVector(VectorID id, double x, double y)
        {
            var polygon = new Polygon();
            polygon.Add(new Point(x, y));
            UpdateCachedData(id, polygon);
            RedrawPolygonVector(id, polygon);
        }

        public void UpdatePolygonVector(VectorID id, IReadOnlyList<double> xs, IReadOnlyList<double> ys)
        {
            // Same as the line case: the paired coordinates go into a PointCollection and
            // CreateWithBuffer builds the Polygon over it.
            var polygon = Polygon.CreateWithBuffer(new PointCollection(xs, ys));
            UpdateCachedData(id, polygon);
            RedrawPolygonVector(id, polygon);
        }

        public void UpdatePolygonVector(VectorID id, Polyline pl)
        {
            // The polyline is converted into a new Polygon before caching, so the cache never
            // holds the caller's Polyline.
            var poly = new Polygon(pl);
            UpdateCachedData(id, poly);
            RedrawPolygonVector(id, poly);
        }

        public void UpdatePolygonVector(VectorID id, IReadOnlyList<Polyline> polylines)
        {
            // One Polygon per polyline, in the same order and count. Example: three polylines give
            // an array of three polygons; an empty list gives an empty array, which is still
            // cached and redrawn.
            var array = new Polygon[polylines.Count];
            for (int i = 0; i < polylines.Count; i++)
            {
                array[i] = new(polylines[i]);
            }
            UpdateCachedData(id, array);
            // The explicit type argument fixes the generic RedrawPolygonVector to Polygon for this
            // array.
            RedrawPolygonVector<Polygon>(id, array);
        }

        public void UpdatePolygonVector(VectorID id, Polygon polygon)
        {
            UpdateCachedData(id, polygon);
            RedrawPolygonVector(id, polygon);
        }

        public void UpdatePolygonVector(VectorID id, IReadOnlyList<Polygon> polygons)
        {
            UpdateCachedData(id, polygons);
            RedrawPolygonVector(id, polygons);
        }

        /// <summary>
        /// Complex polygons need no conversion; the value is cached and redrawn exactly as given.
        /// </summary>
        public void UpdateComplexPolygonVector(VectorID id, ComplexPolygon polygon)
        {
            UpdateCachedData(id, polygon);
            RedrawComplexPolygonVector(id, polygon);
        }

        public void UpdateComplexPolygonVector(VectorID id, IReadOnlyList<ComplexPolygon> polygons)
        {
            UpdateCachedData(id, polygons);
            RedrawComplexPolygonVector(id, polygons);
        }

        public void UpdateComplexPolygonVector(VectorID id, IReadOnlyList<ImmutableMultiPartPolygon> polygons)
        {
            UpdateCachedData(id, polygons);
            RedrawComplexPolygonVector(id, polygons);
        }

        /// <summary>
        /// The list of vertex runs is cached and redrawn unchanged, without building Polygon
        /// objects.
        /// </summary>
        public void UpdatePolygonVector(VectorID id, IReadOnlyList<Memory<Point>> polygons)
        {
            UpdateCachedData(id, polygons);
            RedrawPolygonVector(id, polygons);
        }
        #endregion
        #endregion

        #region Redraw/Transform
        /// <summary>
        /// Splits one mixed list of geometry by kind and sends each kind to the vector whose id is
        /// passed for that kind.
        /// </summary>
        public void UpdateVectors(List<object> vectors, ref VectorID pointsID, ref VectorID segmentsID, ref VectorID polylinesID, ref VectorID polygonsID, ref VectorID complexPolygonsID)
        {
            // ParseVectors sorts the objects into five typed lists; the ?? fallbacks below cover
            // any list that comes back null.
            ParseVectors(vectors, out var points, out var segments, out var lines, out var polygons, out var complexPolygons);
            // A null list is swapped for an empty one, so each of the five ids is still updated,
            // with no geometry, instead of being skipped.
            UpdateVector(pointsID, points ?? new List<Point>());
            UpdateVector(segmentsID, segments ?? new List<Segment>());
            UpdateVector(polylinesID, lines ?? new List<Polyline>());
            UpdateVector(polygonsID, polygons ?? new List<Polygon>());
            UpdateVector(complexPolygonsID, complexPolygons ?? new List<ComplexPolygon>());
        }

        /// <summary>
        /// The type stored when the vector was added decides which Update method runs, so the same
        /// point can feed a point, segment, line or polygon vector.
        /// </summary>
        private void UpdateVector(VectorID id, Point point)
        {
            // The id is looked up in _vectorData before any update, so it must belong to a vector
            // that was already added.
            var type = _vectorData[id].Type;
            switch (type)
            {
                case VectorType.Point:
                    UpdatePointVector(id, point);
                    break;
                case VectorType.Segment:
                    UpdateSegmentVector(id, point);
                    break;
                case VectorType.Line:
                    UpdateLineVector(id, point);
                    break;
                case VectorType.Polygon:
                    UpdatePolygonVector(id, point);
                    break;
                // ComplexPolygon and any other stored type have no point update here and throw
                // NotImplementedException.
                default:
                    throw new NotImplementedException();
            }
        }

        /// <summary>
        /// Public form for a list of points, routed by the stored type exactly as the single-point
        /// version is.
        /// </summary>
        public void UpdateVector(VectorID id, IReadOnlyList<Point> points)
        {
            var type = _vectorData[id].Type;
            switch (type)
            {
                case VectorType.Point:
                    UpdatePointVector(id, points);
                    break;
                case VectorType.Segment:
                    UpdateSegmentVector(id, points);
                    break;
                case VectorType.Line:
                    UpdateLineVector(id, points);
                    break;
                case VectorType.Polygon:
                    UpdatePolygonVector(id, points);
                    // As above, a vector stored as ComplexPolygon or any other type cannot take a
                    // point list and throws.
                    break;
                default:
                    throw new NotImplementedException();
            }
        }
        #endregion
    }
}
