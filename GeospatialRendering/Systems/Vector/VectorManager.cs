/*
 * Keeps a registry of drawable vectors keyed by VectorID and turns points, segments, lines,
 * polygons, complex polygons and text into entries drawn on a canvas; each entry holds its group,
 * type, render state and the shape array currently drawn for it. The Add methods register an entry
 * with its symbology and type, then fill it through the matching Update method. The AddOrUpdate
 * methods choose between adding and updating by whether the caller's id is null, and write any new
 * id back through the ref parameter. Render-side changes go through QueueChange, which hands an
 * action and its model either to the canvas, when it renders asynchronously, or to the entry's
 * group followed by a canvas invalidate. The canvas transformation is derived from
 * TransformationFromBase and the inverse of BaseTransform, and is pushed to the canvas whenever
 * either one changes.
 */
using Geospatial.Rasters.Convolution;
using Geospatial.Rasters.Memory;
using Geospatial.Rendering.Shapes;
using Geospatial.Systems.Shapes;
using Geospatial.Vectors;
using System.Diagnostics;
using Utility.Attributes;
using Utility.Memory;
using Utility.Metadata;
using Utility.Patterns;
using Utility.VisualElements;

namespace Geospatial.Rendering.Systems.Vector {

    /// <summary>
    /// Provides utilities for drawing vectors on a canvas
    /// </summary>
    public partial class VectorManager
        <
        // Top level canvas.
        VectorCanvas,
        // General Shape
        Shape,
        // Polygons and Polylines/Lines
        ContiguousPolygonCollection,
        ContiguousMultiPolygonCollection,
        SegmentShape,
        ContiguousLineCollection,
        // Ellipses
        ContiguousEllipseCollection,
        // Text        
        TextShape,
        // Grouping
        VectorGroup,
        TransformSystem
        >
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
        /// <summary>
        /// Receives the combined transformation, queued actions and invalidate calls; set once in
        /// the constructor.
        /// </summary>
        private VectorCanvas _canvas;
        /// <summary>
        /// Supplied by the constructor and kept so the visible world extent can be read on demand
        /// rather than stored.
        /// </summary>
        private System.Func<Extent> _getVisibleWorldExtent;

        /// <summary>
        /// Counter that starts at 1; this class writes (VectorID)0 into an id to mean "no vector",
        /// as TryDeleteVector and AddVectors do.
        /// </summary>
        private long _vecIdCount = 1;

        /// <summary>
        /// One entry per registered id, compared with VectorID.Comparer. Each entry carries the
        /// group, type, render state, delete flag and current shape array that the clear and render
        /// paths read.
        /// </summary>
        private readonly IDictionary<VectorID, VectorIDData<Shape, VectorGroup>> _vectorData;

        public VectorCanvas Canvas { get { return _canvas; } }


        /// <summary>
        /// Explicit interface member that returns the same canvas field, typed as ICanvas for
        /// callers that only hold IVectorManager.
        /// </summary>
        ICanvas IVectorManager.Canvas { get { return _canvas; } }
        /// <summary>
        /// Counts registered ids, not shapes; an id holding 50 polygons still counts once here.
        /// </summary>
        public int VectorIDCount { get { return _vectorData.Count; } }


        /// <summary>
        /// Sums the lengths of every entry's current shape array. For example, two ids whose arrays
        /// hold 3 and 5 shapes give 8, while VectorIDCount gives 2.
        /// </summary>
        public int VectorCount { get { return _vectorData.Values.Sum(val => val.CurrentlyUsedShapeCache.Length); } }

        /// <summary>
        /// Both accessors are empty, so a handler passed to += is not stored and is never invoked
        /// from here.
        /// </summary>
        public event IHasMetadata.MetadataUpdatedEvent MetadataUpdated
        {
            add { }
            remove { }
        }

        /// <summary>
        /// Number of shapes that are likely on-screen at any given time. This is important to track because there are just so many 
        /// points/line segments that can be on screen for settings like 500-ft where we
        /// have 1000 drone operations here with no limits/thesholds and also have 20 waypoints per flight path when they are turned on and there are
        /// a bunch of structures turned on as well. To avoid melting the display provider with draw calls we need to keep this number under 30k
        /// or so.
        /// </summary>
        private int _onscreenShapeCount;

        /// <summary>
        /// World-space base matrix; set by the constructor and replaced by Normalize. Its inverse
        /// is part of the canvas transformation.
        /// </summary>
        private Matrix3x3D _baseTransform;
        public Matrix3x3D BaseTransform { get { return _baseTransform; } }

        /// <summary>
        /// Starts as identity so the canvas transformation is just the inverse base until a caller
        /// sets a view change.
        /// </summary>
        private Matrix3x3D _transformationFromBase = Matrix3x3D.Identity;
        public Matrix3x3D TransformationFromBase
        {
            get { return _transformationFromBase; }

            set
            {
                // A first row of all zeros makes the matrix singular. Debugger.Break stops here so
                // the bad value can be inspected, and the assignment below still goes ahead
                // afterwards.
                if (value.M11 == 0 && value.M12 == 0 && value.M13 == 0)
                {
                    Debugger.Break();
                }

                // The field must be stored before SetCanvasTransformation, because that method
                // reads the property to build the canvas matrix.
                _transformationFromBase = value;

                // Updating the canvas before raising the event means subscribers already see the
                // canvas carrying the new matrix.
                SetCanvasTransformation();


                this.TransformationFromBaseChanged?.Invoke(value);

                // Runs last, after the canvas and subscribers have the new matrix, so the dynamic
                // vector refresh works against the current view.
                TryUpdateDynamicVectors();
            }
        }

        /// <summary>
        /// Starting values before any dynamic vector update has recorded its transformation and
        /// extent.
        /// </summary>
        private Matrix3x3D _lastDynamicVectorUpdateTransformation = Matrix3x3D.Identity;

        private Extent _lastDynamicVectorUpdateExtent = Extent.NullExtent;
        /// <summary>
        /// Raised by the TransformationFromBase setter with the new matrix, after the canvas has
        /// been updated.
        /// </summary>
        public event TransformationFromBaseChangedEvent? TransformationFromBaseChanged;

        /// <summary>
        /// Caching shape lists so they are not reallocated on every rendering loop
        /// is more efficient. This seems to yield about a 2x performance improvement.
        /// Tested in unit tests of VectorManager directly. Worth doing even though
        /// every single shape in the array seems to need its transformations updated
        /// regardless. Saves allocations really. Shapes are all an array of large raw structures.
        /// So we would be "updating" them anyway. We update a list of references to the array.
        /// </summary>
        private SortedList<int, Shape[]> _shapeArrayCache = new SortedList<int, Shape[]>();

        /// <summary>
        /// Tuned to yield a about a 100mb max cache size, which seems enough to provide the desired benefit.
        /// </summary>
        private int _shapeArrayCacheMaxSize = 250;

        /// <summary>
        /// Starts as NullExtent, meaning no extent has been computed yet.
        /// </summary>
        private Extent _lastComputedExtent = Extent.NullExtent;

        public VectorManager(VectorCanvas canvas,
                                Func<Extent> getVisibleWorldExtent,
                                Matrix3x3D baseTransformation)
        {
            // The canvas and base transform must be assigned before the setter call below, because
            // SetCanvasTransformation reads both.
            _canvas = canvas;
            _getVisibleWorldExtent = getVisibleWorldExtent;
            this._baseTransform = baseTransformation;

            // Going through the setter rather than the field pushes the initial matrix to the
            // canvas and raises TransformationFromBaseChanged once at construction.
            TransformationFromBase = Matrix3x3D.Identity;

            _vectorData = new Dictionary<VectorID, VectorIDData<Shape, VectorGroup>>(new VectorID.Comparer());
        }

        /// <summary>
        /// Chooses where a render change runs. During asynchronous rendering the action and its
        /// model go to the canvas queue. Otherwise they are queued on the entry's group, and the
        /// canvas is invalidated so a redraw picks them up.
        /// </summary>
        private void QueueChange(Action<object> action,
                                object model,
                                VectorGroup group,
                                VectorType type)
        {

            if (Canvas.IsRenderingAsync())
            {
                Canvas.TryQueueAction(action, model);
            }
            else
            {
                group.QueueRenderUpdate(action, model);
                Canvas.Invalidate();
            }
        }

        /// <summary>
        /// Canvas matrix = TransformationFromBase × inverse(BaseTransform). With a base of
        /// Translation(100, 50) and an identity view, the canvas gets the inverse translation
        /// (-100, -50). The two source matrices are also copied to the canvas.
        /// </summary>
        private void SetCanvasTransformation()
        {
            _canvas.Transformation = TransformationFromBase * BaseTransform.Invert();
            _canvas.TransformationFromBase = TransformationFromBase;
            _canvas.BaseTransform = BaseTransform;
        }

        /// <summary>
        /// Re-centres world coordinates on the given point. The base change, the canvas update and
        /// the full redraw from cached data all run together inside one queued canvas action rather
        /// than at the time of the call.
        /// </summary>
        public void Normalize(Point center)
        {
            Canvas.TryQueueAction((object model) =>
            {
                // With center (100, 50), the canvas matrix becomes the inverse translation, so
                // that world point lands at the origin before the view transformation applies.
                this._baseTransform = Matrix3x3D.Translation(center.X, center.Y);

                SetCanvasTransformation();

                RedrawAllFromCachedData(VectorManagerRedrawReason.Unknown);
            }, null);
        }

        /// <summary>
        /// Makes updating complex vectors a lot easier by taking all the vectors we need, getting the polylines, polygons and points out of them
        /// and adding these vectors to their respective layers if necessary and updating the vectors in these layers
        /// </summary>
        /// <param name="vectors">The vectors to parse and add to their respective layers</param>
        /// <param name="symbology">The symbology for all the vectors</param>
        /// <param name="pointsID">ID to add the points to</param>
        /// <param name="segmentsID">ID to add the segments to</param>
        /// <param name="polylinesID">ID to add the polylines to</param>
        /// <param name="polygonsID">ID to add the polygons to</param>
        public void AddOrUpdateVectors(IList<object> vectors,
                                       VectorSymbology symbology,
                                       ref VectorID pointsID,
                                       ref VectorID segmentsID,
                                       ref VectorID polylinesID,
                                       ref VectorID polygonsID,
                                       ref VectorID complexPolygonsID)
        {
            // Splits the mixed input into one list per geometry kind. A kind left null is treated
            // below as having nothing to show.
            ParseVectors(vectors,
                         out List<Point> points,
                         out List<Segment> segments,
                         out List<Polyline> polylines,
                         out List<Polygon> polygons,
                         out List<ComplexPolygon> complexPolygons);

            // Each kind is handled the same way. A list adds the vector or updates it in place;
            // null clears the existing vector instead of deleting it, so the caller's id stays
            // registered and can be refilled by a later call. An id not in the map makes
            // TryClearVector return without doing anything.
            if (points != null)
            {
                AddOrUpdateVector(ref pointsID, points, symbology, VectorType.Point);
            }
            else
            {
                TryClearVector(ref pointsID);
            }

            if (segments != null)
            {
                AddOrUpdateVector(ref segmentsID, segments, symbology, VectorType.Segment);
            }
            else
            {
                TryClearVector(ref segmentsID);
            }

            if (polylines != null)
            {
                AddOrUpdateVector(ref polylinesID, polylines, symbology, VectorType.Line);
            }
            else
            {
                TryClearVector(ref polylinesID);
            }

            if (polygons != null)
            {
                AddOrUpdateVector(ref polygonsID, polygons, symbology, VectorType.Polygon);
            }
            else
            {
                TryClearVector(ref polygonsID);
            }

            if (complexPolygons != null)
            {
                AddOrUpdateVector(ref complexPolygonsID, complexPolygons, symbology, VectorType.ComplexPolygon);
            } else
            {
                TryClearVector(ref complexPolygonsID);
            }

        }

        /// <summary>
        /// Adds when the id is null; otherwise the symbology is applied first and the text second.
        /// The single-label overload below does these in the opposite order.
        /// </summary>
        public void AddOrUpdateVector(ref VectorID id, IReadOnlyList<ILabelDefinition> text, VectorSymbology symb, VectorType type = VectorType.Text)
        {
            if (id.IsNull())
            {
                id = AddTextVector(text, symb);
            }
            else
            {
                TryUpdateSymbology(id, symb);

                UpdateTextVector(id, text);
            }
        }

        /// <summary>
        /// Same add-or-update choice for one label, but the text is updated before the symbology.
        /// </summary>
        public void AddOrUpdateVector(ref VectorID id, ILabelDefinition text, VectorSymbology symb, VectorType type = VectorType.Text)
        {
            if (id.IsNull())
            {
                id = AddTextVector(text, symb);
            }
            else
            {
                UpdateTextVector(id, text);

                TryUpdateSymbology(id, symb);
            }
        }

        /// <summary>
        /// Pattern shared by the geometry overloads. A null id triggers AddVector, and the new id
        /// is written back through ref so the caller's next call takes the update path. A non-null
        /// id gets TryUpdateSymbology, which returns quietly for unknown ids, then UpdateVector.
        /// The type argument is only passed on the add path.
        /// </summary>
        public void AddOrUpdateVector(ref VectorID id, Point point, VectorSymbology symb, VectorType type = VectorType.Point)
        {
            if (id.IsNull())
            {
                id = AddVector(point, symb, type);
            }
            else
            {
                TryUpdateSymbology(id, symb);

                UpdateVector(id, point);
            }
        }

        public void AddOrUpdateVector(ref VectorID id, Memory<Point> point, VectorSymbology symb, VectorType type = VectorType.Point)
        {
            if (id.IsNull())
            {
                id = AddVector(point, symb, type);
            }
            else
            {
                TryUpdateSymbology(id, symb);

                UpdateVector(id, point);
            }
        }

        /// <summary>
        /// A list of points defaults to the Point type, so each point becomes its own shape rather
        /// than a connected line.
        /// </summary>
        public void AddOrUpdateVector(ref VectorID id, IReadOnlyList<Point> points, VectorSymbology symb, VectorType type = VectorType.Point)
        {
            if (id.IsNull())
            {
                id = AddVector(points, symb, type);
            }
            else
            {
                TryUpdateSymbology(id, symb);

                UpdateVector(id, points);
            }
        }


        public void AddOrUpdateVector(ref VectorID id, Segment segment, VectorSymbology symb, VectorType type = VectorType.Segment)
        {
            if (id.IsNull())
            {
                id = AddVector(segment, symb, type);
            }
            else
            {
                TryUpdateSymbology(id, symb);

                UpdateVector(id, segment);
            }
        }

        /// <summary>
        /// A list of segments becomes one id with many segments. Passing a different VectorType
        /// only affects the first call, which creates the entry.
        /// </summary>
        public void AddOrUpdateVector(ref VectorID id, IReadOnlyList<Segment> segments, VectorSymbology symb, VectorType type = VectorType.Segment)
        {
            if (id.IsNull())
            {
                id = AddVector(segments, symb, type);
            }
            else
            {
                TryUpdateSymbology(id, symb);

                UpdateVector(id, segments);
            }
        }

        public void AddOrUpdateVector(ref VectorID id, Polyline polyline, VectorSymbology symb, VectorType type = VectorType.Line)
        {
            if (id.IsNull())
            {
                id = AddVector(polyline, symb, type);
            }
            else
            {
                TryUpdateSymbology(id, symb);

                UpdateVector(id, polyline);
            }
        }

        /// <summary>
        /// Polylines default to the Line type; the same list could be drawn as points or polygons
        /// by passing another type on the first call.
        /// </summary>
        public void AddOrUpdateVector(ref VectorID id, IReadOnlyList<Polyline> polylines, VectorSymbology symb, VectorType type = VectorType.Line)
        {
            if (id.IsNull())
            {
                id = AddVector(polylines, symb, type);
            }
            else
            {
                TryUpdateSymbology(id, symb);

                UpdateVector(id, polylines);
            }
        }

        public void AddOrUpdateVector(ref VectorID id, Polygon polygon, VectorSymbology symb, VectorType type = VectorType.Polygon)
        {
            if (id.IsNull())
            {
                id = AddVector(polygon, symb, type);
            }
            else
            {
                TryUpdateSymbology(id, symb);

                UpdateVector(id, polygon);
            }
        }

        public void AddOrUpdateVector(ref VectorID id, IReadOnlyList<Polygon> polygons, VectorSymbology symb, VectorType type = VectorType.Polygon)
        {
            if (id.IsNull())
            {
                id = AddVector(polygons, symb, type);
            }
            else
            {
                TryUpdateSymbology(id, symb);

                UpdateVector(id, polygons);
            }
        }

        /// <summary>
        /// Complex polygons default to the ComplexPolygon type, the kind that
        /// ContiguousMultiPolygonCollection shapes represent.
        /// </summary>
        public void AddOrUpdateVector(ref VectorID id, ComplexPolygon polygon, VectorSymbology symb, VectorType type = VectorType.ComplexPolygon)
        {
            if (id.IsNull())
            {
                id = AddVector(polygon, symb, type);
            }
            else
            {
                TryUpdateSymbology(id, symb);

                UpdateVector(id, polygon);
            }
        }

        public void AddOrUpdateVector(ref VectorID id, IReadOnlyList<ComplexPolygon> polygons, VectorSymbology symb, VectorType type = VectorType.ComplexPolygon)
        {
            if (id.IsNull())
            {
                id = AddVector(polygons, symb, type);
            }
            else
            {
                TryUpdateSymbology(id, symb);

                UpdateVector(id, polygons);
            }
        }

        /// <summary>
        /// Raw point runs default to Line here, whereas AddPolygonVector with the same argument
        /// type creates a Polygon entry.
        /// </summary>
        public void AddOrUpdateVector(ref VectorID id, IReadOnlyList<Memory<Point>> listOfPts, VectorSymbology symb, VectorType type = VectorType.Line)
        {
            if (id.IsNull())
            {
                id = AddVector(listOfPts, symb, type);
            }
            else
            {
                TryUpdateSymbology(id, symb);

                UpdateVector(id, listOfPts);
            }
        }

        public void AddOrUpdateVector(ref VectorID id, IReadOnlyList<ImmutableMultiPartPolygon> listOfPts, VectorSymbology symb, VectorType type = VectorType.ComplexPolygon)
        {
            if (id.IsNull())
            {
                id = AddVector(listOfPts, symb, type);
            }
            else
            {
                TryUpdateSymbology(id, symb);

                UpdateVector(id, listOfPts);
            }
        }

        /// <summary>
        /// Empties a vector but keeps its id registered. An unknown id returns silently, while an
        /// id already queued for delete throws, because clearing it would revive a vector that is
        /// being removed. The ref parameter is not changed.
        /// </summary>
        public void TryClearVector(ref VectorID id)
        {
            if (!_vectorData.TryGetValue(id, out var vectorData))
            {
                return;
            }

            if (vectorData.QueuedForDelete)
            {
                throw new InvalidOperationException("Clearing deleted vector.");
            }
            else
            {
                //if we are going to renderer clear them from the cache as well so their state updates...
                ClearCachedData(id);

                // We incriment our own render state immediately because we cant call async change events like 
                // UpdateVector or its PolyVector/pointvector counterparts since they will replace the metadata
                // with that of the current _vectorData map and not the cache, which would blow us up in some edge
                // cases.
                vectorData.IncrementRenderState(VectorActionType.Clear);

                // The render state captured after the increment lets the queued action tell
                // whether any later change superseded this clear.
                var renderState = vectorData.RenderState;

                // The package comes from a pool and carries everything the action needs, so the
                // action captures no locals and reads its inputs only from the model argument.
                var data = ClearVectorDataPackage.Pool.Acquire();

                data.VectorManager = this;
                data.Data = vectorData;
                data.CachedRenderState = renderState;

                QueueChange((model) =>
                {
                    // A model of any other type throws ArgumentException, since the action cannot
                    // work without the package's fields.
                    var clearVectorDataPackage = model as ClearVectorDataPackage;

                    if (clearVectorDataPackage == null)
                    {
                        throw new ArgumentException();
                    }

                    var cachedRenderState = clearVectorDataPackage.CachedRenderState;
                    var vectorData = clearVectorDataPackage.Data;
                    var vm = clearVectorDataPackage.VectorManager;
                    // The fields are copied to locals first, because Clear wipes the package
                    // before it goes back to the pool.
                    clearVectorDataPackage.Clear();

                    //Did we get more work to do since we clear this vector?
                    if (cachedRenderState != vectorData.RenderState)
                    {
                        // Example: the clear captured state 5, and an update queued before this
                        // action ran raised it to 6. Since 6 ≠ 5, this clear is dropped and the
                        // newer action decides what is shown. The package is still returned to the
                        // pool.
                        ClearVectorDataPackage.Pool.Return(clearVectorDataPackage);

                        return;
                    }

                    vm.ValidateVectorMapContains(vectorData.ID);

                    // Rebuilt with a count of 0 and no shapes; the result becomes the entry's
                    // current array, which VectorCount then sums.
                    var shapeCache = vm.UpdateShapeCache(vectorData, 0, null);

                    vectorData.CurrentlyUsedShapeCache = shapeCache;

                    ClearVectorDataPackage.Pool.Return(clearVectorDataPackage);
                },
                data,
                vectorData.Group,
                vectorData.Type);
            }
        }

        /// <summary>
        /// A null id is a no-op, but a non-null id missing from the map throws. After deletion the
        /// caller's id is reset to 0, so a later AddOrUpdate call on it adds a fresh vector.
        /// </summary>
        public void TryDeleteVector(ref VectorID id)
        {
            if (id.IsNull())
            {
                return;
            }

            if (!_vectorData.ContainsKey(id))
            {
                throw new ArgumentException();
            }

            DeleteVector(id);

            id = (VectorID)0;
        }

        /// <summary>
        /// Unlike the ref overload, this ignores unknown ids silently and leaves the caller's copy
        /// of the id unchanged.
        /// </summary>
        public void TryDeleteVector(VectorID id)
        {
            if (id.IsNull() || !_vectorData.ContainsKey(id))
            {
                return;
            }

            DeleteVector(id);
        }

        /// <summary>
        /// Null and unregistered ids are ignored, which lets the AddOrUpdate methods call this
        /// before any existence check.
        /// </summary>
        public void TryUpdateSymbology(VectorID id, VectorSymbology symb)
        {
            if (id.IsNull())
            {
                return;
            }

            if (!_vectorData.ContainsKey(id))
            {
                return;
            }

            UpdateSymbology(_vectorData[id], symb);
        }

        /// <summary>
        /// Every Add method follows the same two steps: InternalAddVector registers an entry for
        /// the symbology and type and returns its id, then the matching Update method supplies the
        /// content for that id.
        /// </summary>
        public VectorID AddTextVector(ILabelDefinition text, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Text);

            UpdateTextVector(id, text);

            return id;
        }

        public VectorID AddTextVector(IReadOnlyList<ILabelDefinition> text, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Text);

            UpdateTextVector(id, text);

            return id;
        }

        public VectorID AddPointVector(Point point, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Point);

            UpdatePointVector(id, point);

            return id;
        }

        public VectorID AddPointVector(IReadOnlyList<Point> points, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Point);

            UpdatePointVector(id, points);

            return id;
        }

        public VectorID AddPointVector(double x, double y, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Point);

            UpdatePointVector(id, x, y);

            return id;
        }

        public VectorID AddPointVector(IReadOnlyList<double> xs, IReadOnlyList<double> ys, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Point);

            UpdatePointVector(id, xs, ys);

            return id;
        }


        /// <summary>
        /// The entry type is Point even though the input is a segment, so a Point entry is filled
        /// from segment geometry.
        /// </summary>
        public VectorID AddPointVector(Segment seg, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Point);

            UpdatePointVector(id, seg);

            return id;
        }

        public VectorID AddPointVector(IReadOnlyList<Segment> segments, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Point);

            UpdatePointVector(id, segments);

            return id;
        }

        public VectorID AddPointVector(Polyline pl, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Point);

            UpdatePointVector(id, pl);

            return id;
        }

        public VectorID AddPointVector(IReadOnlyList<Polyline> lines, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Point);

            UpdatePointVector(id, lines);

            return id;
        }

        public VectorID AddPointVector(Polygon polygon, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Point);

            UpdatePointVector(id, polygon);

            return id;
        }

        public VectorID AddPointVector(IReadOnlyList<Polygon> polygons, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Point);

            UpdatePointVector(id, polygons);

            return id;
        }

        public VectorID AddPointVector(Memory<Point> points, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Point);

            UpdatePointVector(id, points);

            return id;
        }

        /// <summary>
        /// The reverse mapping: a Segment entry filled from a single point.
        /// </summary>
        public VectorID AddSegmentVector(Point point, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Segment);

            UpdateSegmentVector(id, point);

            return id;
        }

        public VectorID AddSegmentVector(double x, double y, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Segment);

            UpdateSegmentVector(id, x, y);

            return id;
        }

        public VectorID AddSegmentVector(IReadOnlyList<Point> points, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Segment);

            UpdateSegmentVector(id, points);

            return id;
        }

        /// <summary>
        /// The four coordinates are wrapped into one Segment from (x1, y1) to (x2, y2) before the
        /// segment update.
        /// </summary>
        public VectorID AddSegmentVector(double x1, double y1, double x2, double y2, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Segment);

            UpdateSegmentVector(id, new Segment(x1, y1, x2, y2));

            return id;
        }

        /// <summary>
        /// xs and ys are passed as parallel coordinate lists to the segment update.
        /// </summary>
        public VectorID AddSegmentVector(IReadOnlyList<double> xs, IReadOnlyList<double> ys, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Segment);

            UpdateSegmentVector(id, xs, ys);

            return id;
        }
        public VectorID AddSegmentVector(Segment seg, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Segment);

            UpdateSegmentVector(id, seg);

            return id;
        }

        public VectorID AddSegmentVector(IReadOnlyList<Segment> segments, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Segment);

            UpdateSegmentVector(id, segments);

            return id;
        }

        /// <summary>
        /// A Segment entry built from a polyline's geometry.
        /// </summary>
        public VectorID AddSegmentVector(Polyline line, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Segment);

            UpdateSegmentVector(id, line);

            return id;
        }

        public VectorID AddSegmentVector(IReadOnlyList<Polyline> lines, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Segment);

            UpdateSegmentVector(id, lines);

            return id;
        }

        public VectorID AddSegmentVector(Polygon polygon, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Segment);

            UpdateSegmentVector(id, polygon);

            return id;
        }

        public VectorID AddSegmentVector(IReadOnlyList<Polygon> polygons, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Segment);

            UpdateSegmentVector(id, polygons);

            return id;
        }
        /// <summary>
        /// A Line entry filled from a single point.
        /// </summary>
        public VectorID AddLineVector(Point point, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Line);

            UpdateLineVector(id, point);

            return id;
        }

        public VectorID AddLineVector(double x, double y, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Line);

            UpdateLineVector(id, x, y);

            return id;
        }

        public VectorID AddLineVector(IReadOnlyList<Point> points, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Line);

            UpdateLineVector(id, points);

            return id;
        }

        public VectorID AddLineVector(IReadOnlyList<double> xs, IReadOnlyList<double> ys, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Line);

            UpdateLineVector(id, xs, ys);

            return id;
        }
        public VectorID AddLineVector(Polyline line, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Line);

            UpdateLineVector(id, line);

            return id;
        }

        public VectorID AddLineVector(IReadOnlyList<Polyline> lines, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Line);

            UpdateLineVector(id, lines);

            return id;
        }

        /// <summary>
        /// A polygon passed here is stored as a Line entry, not a Polygon.
        /// </summary>
        public VectorID AddLineVector(Polygon polygon, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Line);

            UpdateLineVector(id, polygon);

            return id;
        }

        public VectorID AddLineVector(IReadOnlyList<Polygon> polygons, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Line);

            UpdateLineVector(id, polygons);

            return id;
        }

        /// <summary>
        /// Each Memory&lt;Point&gt; in the list is passed to the line update for one Line entry.
        /// </summary>
        public VectorID AddLineVector(IReadOnlyList<Memory<Point>> lines, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Line);

            UpdateLineVector(id, lines);

            return id;
        }

        public VectorID AddLineVector(Memory<Point> line, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Line);

            UpdateLineVector(id, line);

            return id;
        }

        public VectorID AddPolygonVector(Point point, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Polygon);

            UpdatePolygonVector(id, point);

            return id;
        }

        public VectorID AddPolygonVector(double x, double y, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Polygon);

            UpdatePolygonVector(id, x, y);

            return id;
        }

        public VectorID AddPolygonVector(IReadOnlyList<Point> points, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Polygon);

            UpdatePolygonVector(id, points);

            return id;
        }

        public VectorID AddPolygonVector(IReadOnlyList<double> xs, IReadOnlyList<double> ys, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Polygon);

            UpdatePolygonVector(id, xs, ys);

            return id;
        }
        /// <summary>
        /// A Polygon entry filled from a polyline's points.
        /// </summary>
        public VectorID AddPolygonVector(Polyline line, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Polygon);

            UpdatePolygonVector(id, line);

            return id;
        }

        public VectorID AddPolygonVector(IReadOnlyList<Polyline> lines, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Polygon);

            UpdatePolygonVector(id, lines);

            return id;
        }

        public VectorID AddPolygonVector(Polygon polygon, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Polygon);

            UpdatePolygonVector(id, polygon);

            return id;
        }

        public VectorID AddPolygonVector(IReadOnlyList<Polygon> polygons, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Polygon);

            UpdatePolygonVector(id, polygons);

            return id;
        }

        /// <summary>
        /// Complex polygons get their own entry type, separate from simple polygons.
        /// </summary>
        public VectorID AddComplexPolygonVector(ComplexPolygon polygon, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.ComplexPolygon);

            UpdateComplexPolygonVector(id, polygon);

            return id;
        }

        public VectorID AddComplexPolygonVector(IReadOnlyList<ComplexPolygon> polygons, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.ComplexPolygon);

            UpdateComplexPolygonVector(id, polygons);

            return id;
        }

        /// <summary>
        /// Takes ImmutableMultiPartPolygon values and registers a ComplexPolygon entry for them.
        /// </summary>
        public VectorID AddComplexPolygonVector(IReadOnlyList<ImmutableMultiPartPolygon> polygons, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.ComplexPolygon);

            UpdateComplexPolygonVector(id, polygons);

            return id;
        }

        /// <summary>
        /// Unlike the AddOrUpdate overload for the same argument type, this registers a Polygon
        /// entry.
        /// </summary>
        public VectorID AddPolygonVector(IReadOnlyList<Memory<Point>> lines, VectorSymbology symbology)
        {
            var id = InternalAddVector(symbology, VectorType.Polygon);

            UpdatePolygonVector(id, lines);

            return id;
        }

        /// <summary>
        /// Makes updating complex vectors a lot easier by taking all the vectors we need, getting the polylines, polygons and points out of them
        /// and adding these vectors to their respective layers if necessary and updating the vectors in these layers
        /// </summary>
        /// <param name="vectors">The vectors to parse and add to their respective layers</param>
        /// <param name="symbology">The symbology for all the vectors</param>
        /// <param name="pointsID">ID to add the points to</param>
        /// <param name="segmentsID">ID to add the segments to</param>
        /// <param name="polylinesID">ID to add the polylines to</param>
        /// <param name="polygonsID">ID to add the polygons to</param>
        public void AddVectors(List<object> vectors,
                               VectorSymbology symbology,
                               out VectorID pointsID,
                               out VectorID segmentsID,
                               out VectorID polylinesID,
                               out VectorID polygonsID,
                               out VectorID complexPolygonsID)
        {
            // Same split as AddOrUpdateVectors, but this always adds. Calling it again with the
            // same input registers a new set of ids and leaves the earlier ones untouched.
            ParseVectors(vectors,
                         out List<Point> points,
                         out List<Segment> segments,
                         out List<Polyline> polylines,
                         out List<Polygon> polygons,
                         out List<ComplexPolygon> complexPolygons);

            if (points != null)
            {
                pointsID = AddVector(points, symbology, VectorType.Point);
            }
            else
            {
                // Kinds with no list get (VectorID)0, so every out parameter is assigned and the
                // caller can pass these ids straight to AddOrUpdateVectors later.
                pointsID = (VectorID)0;
            }

            if (segments != null)
            {
                segmentsID = AddVector(segments, symbology, VectorType.Segment);
            }
            else
            {
                segmentsID = (VectorID)0;
            }

            if (polylines != null)
            {
                polylinesID = AddVector(polylines, symbology, VectorType.Line);
            }
            else
            {
                polylinesID = (VectorID)0;
            }

            if (polygons != null)
            {
                polygonsID = AddVector(polygons, symbology, VectorType.Polygon);
            }
            else
            {
                polygonsID = (VectorID)0;
            }

            if (complexPolygons != null)
            {
                complexPolygonsID = AddVector(complexPolygons, symbology, VectorType.ComplexPolygon);
            }
            else
            {
                complexPolygonsID = (VectorID)0;
            }
        }
    }
}
