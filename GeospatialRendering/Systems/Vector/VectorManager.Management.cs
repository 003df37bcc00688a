/*
 * Manages a generic vector layer's existing vectors: it queues their symbology, deletion and
 * z-order changes, drives view navigation and redraws vectors from their cached source data. Each
 * vector's state is a VectorIDData record in _vectorData, keyed by VectorID. The record holds its
 * canvas group, the current and pending symbology, the cached source data and the delete and
 * dispose flags. Symbology, delete and z-index changes are not applied at once. They are packed
 * into pooled data packages and passed to QueueChange as delegates, which later apply them to the
 * group and return the package to its pool. Navigation only rewrites TransformationFromBase.
 * Dynamic-source vectors are redrawn from their cache once the view has changed enough.
 */
using System;
using System.Collections.Generic;

using Utility;
using Geospatial;
using Utility.Memory;
using Utility.Metadata;
using Geospatial.Vectors;
using Utility.VisualElements;

using Geospatial.Rasters.Convolution;
using Geospatial.Systems.Shapes;
using System.Collections.Concurrent;

namespace Geospatial.Rendering.Systems.Vector
{
    public partial class VectorManager<VectorCanvas, Shape, ContiguousPolygonCollection, 
                                                ContiguousMultiPolygonCollection, 
                                                SegmentShape, ContiguousLineCollection, 
                                                ContiguousEllipseCollection, 
                                                TextShape, 
                                                VectorGroup, 
                                                TransformSystem> : IVectorManager, IHasMetadata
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
        #region Vector Management

        /// <summary>
        /// Stores symb as the vector's pending symbology and queues at most one delegate per
        /// pending value. A deleted vector throws, and a null symb is ignored.
        /// </summary>
        private void UpdateSymbology(VectorIDData<Shape, VectorGroup> data, VectorSymbology symb)
        {
            if (data.QueuedForDelete)
                throw new InvalidOperationException("Updating symbology of deleted vector.");

            if (symb == null)
                return;

            // If a delegate is already pending, only the stored value is replaced. That delegate
            // reads QueueSymbology when it runs, so the last value set before it runs wins. For
            // example, two calls with A then B, made before the queue runs, apply only B.
            var alreadyInQueue = data.QueueSymbology != null;
            data.QueueSymbology = symb;
            if (alreadyInQueue)
                return;

            var g = (IVectorCanvas)data.Group;
            // The comparison runs only when nothing was pending. If the group already shows every
            // property of symb, the pending value is dropped and no delegate is queued.
            if(g.Fill == symb.FillColor && g.Stroke == symb.PenColor && g.StrokeThickness == symb.PenWidth && g.IsStrokeDotted == symb.IsDotted && 
                g.DottedStrokeStyle == symb.DottedStrokeStyle && g.Translation == symb.Translation && g.IsTranslated == symb.IsTranslated && 
                g.HaloColor == symb.HaloColor && g.HaloThickness == symb.HaloThickness && g.Font == symb.Font && 
                g.TextEmphasis == symb.TextEmphasis && g.TextMaxWidth == symb.TextMaxWidth)
            {
                data.QueueSymbology = null;
                return;
            }

            var a = g.IsStrokeDotted;

            // The package carries the manager and record into the delegate through its model
            // argument, and the delegate reads everything from that argument.
            var package = UpdateSymbologyDataPackage.Pool.Acquire();
            package.VectorManager = this;
            package.Data = data;

            // Runs later from the change queue. The pending symbology is read here at run time
            // rather than captured at queue time, which is what lets later calls before this point
            // overwrite it.
            QueueChange(delegate (object model) 
            {
                if (model is not UpdateSymbologyDataPackage package)
                    throw new ArgumentException();

                var mgr = package.VectorManager;
                var d = package.Data;
                // The values are copied to locals before package.Clear(), since the package is
                // emptied and may go back to the pool before they are used.
                var s = d.QueueSymbology;
                package.Clear();

                // A vector deleted after this delegate was queued is skipped. DeleteVector has
                // already nulled its pending and current symbology.
                if (d.IsDisposed)
                {
                    UpdateSymbologyDataPackage.Pool.Return(package);
                    return;
                }

                if (s != null)
                {
                    // The new symbology is recorded on the record as well as copied field by field
                    // onto the group, so both agree after this runs.
                    d.Symbology = s;
                    var g = (IVectorCanvas)d.Group;
                    g.Fill = s.FillColor;
                    g.Stroke = s.PenColor;
                    g.StrokeThickness = s.PenWidth;
                    g.IsStrokeDotted = s.IsDotted;
                    g.DottedStrokeStyle = s.DottedStrokeStyle;
                    g.Translation = s.Translation;
                    g.IsTranslated = s.IsTranslated;
                    g.HaloColor = s.HaloColor;
                    g.HaloThickness = s.HaloThickness;
                    g.Font = s.Font;
                    g.TextEmphasis = s.TextEmphasis;
                    g.TextMaxWidth = s.TextMaxWidth;
                }

                // Clearing the pending value lets the next UpdateSymbology call queue a new
                // delegate instead of only replacing a value.
                d.QueueSymbology = null;

                UpdateSymbologyDataPackage.Pool.Return(package);
            }, package, data.Group, data.Type);
        }

        /// <summary>
        /// Marks the vector as queued for delete at once and defers the actual teardown to a queued
        /// delegate. From this call on, UpdateSymbology and a second DeleteVector on the same
        /// record throw, and RedrawAllFromCachedData skips it. The id must be present in
        /// _vectorData for the lookup to succeed.
        /// </summary>
        public void DeleteVector(VectorID id)
        {
            var d = _vectorData[id];

            if (d.QueuedForDelete)
                throw new InvalidOperationException("Clearing deleted vector.");

            d.QueueForDelete();

            var package = DeleteVectorDataPackage.Pool.Acquire();
            package.VectorManager = this;
            package.Data = d;
            package.ID = id;
            package.CachedRenderState = d.RenderState;
            // Teardown runs later from the change queue. It returns the shapes and the group to
            // their pools and only then removes the id from the map.
            QueueChange(delegate (object model)
            {
                if (model is not DeleteVectorDataPackage package)
                    throw new ArgumentException();

                var mgr = package.VectorManager;
                var data = package.Data;
                var id = package.ID;
                var cachedRenderState = package.CachedRenderState;

                package.Clear();
                DeleteVectorDataPackage.Pool.Return(package);

                // Teardown runs under a lock on the record. The IsDisposed check makes a second
                // run of this delegate for the same record do nothing.
                lock (data)
                {
                    if (data.IsDisposed)
                        return;

                    data.QueueForDelete();

                    // Each shape the vector currently uses goes back to the pool for its vector
                    // type. The on-screen counter drops by the same count, for example by 12 for
                    // 12 shapes. The cache is then set empty so the record no longer refers to
                    // pooled shapes.
                    var shapes = data.CurrentlyUsedShapeCache.Span;
                    for (int i = 0; i < shapes.Length; i++)
                        mgr.ReturnShapeToPool(data.Type, shapes[i]);
                    mgr._onscreenShapeCount -= shapes.Length;
                    data.CurrentlyUsedShapeCache = Memory<Shape>.Empty;

                    // The group leaves the canvas before it is emptied and pooled, so the canvas
                    // never holds a pooled group.
                    mgr._canvas.RemoveChild_NoQueue(data.Group);
                    // IsDisposed is set here, which also makes any UpdateSymbology delegate still
                    // queued for this record return early.
                    data.IsDisposed = true;
                    data.Symbology = null;
                    data.QueueSymbology = null;
                    // The group's resources are released and its contents cleared before it is
                    // returned to _vectorGroupPool, so a reused group starts empty.
                    data.Group.DisposeInternalResources();
                    data.Group.Clear();
                    _vectorGroupPool.Return(data.Group);

                    // The map has its own lock for removal. After this, _vectorData[id] no longer
                    // finds the vector.
                    lock (mgr._vectorData)
                        mgr._vectorData.Remove(id);
                }
            }, package, d.Group, d.Type);
        }

        /// <summary>
        /// Chooses the pool from the vector type and returns the shape to it. For Point, Line,
        /// Polygon and ComplexPolygon the shape must be that type's collection class, or
        /// NotImplementedException is thrown. The same exception is thrown for any unlisted type.
        /// </summary>
        private void ReturnShapeToPool(VectorType type, Shape shape)
        {
            switch (type)
            {
                case VectorType.Point:
                    if (shape is ContiguousEllipseCollection cc)
                    {
                        cc.DisposeInternalResources();
                        _ellipseCollectionPool.Return(cc);
                    }
                    else throw new NotImplementedException();
                    break;
                case VectorType.Segment:
                    // The cast goes through object, and throws InvalidCastException if shape is
                    // not a SegmentShape.
                    _segmentPool.Return((SegmentShape)(object)shape);
                    break;
                case VectorType.Line:
                    if (shape is ContiguousLineCollection cl)
                    {
                        cl.DisposeInternalResources();
                        _lineCollectionPool.Return(cl);
                    }
                    else throw new NotImplementedException();
                    break;
                case VectorType.Polygon:
                    if (shape is ContiguousPolygonCollection gg)
                    {
                        gg.DisposeInternalResources();
                        _polygonCollectionPool.Return(gg);
                    }
                    else throw new NotImplementedException();
                    break;
                case VectorType.Text:
                    // As with segments, a shape that is not a TextShape makes this cast throw
                    // InvalidCastException.
                    var text = (TextShape)(object)shape;
                    text.DisposeInternalResources();
                    _textPool.Return(text);
                    break;
                case VectorType.ComplexPolygon:
                    if (shape is ContiguousMultiPolygonCollection complex)
                    {
                        complex.DisposeInternalResources();
                        _complexPolygonCollectionPool.Return(complex);
                    }
                    else throw new NotImplementedException();
                    break;
                default:
                    throw new NotImplementedException();
            }
        }

        /// <summary>
        /// Removes one shape from the vector's group and decrements _onscreenShapeCount, which
        /// GetMetadata reports as "Rendered Shapes".
        /// </summary>
        private void RemoveShapeFromScreen(VectorID id, Shape shape)
        {
            _vectorData[id].Group.RemoveShape(shape);

            _onscreenShapeCount--;
        }

        /// <summary>
        /// Trims count shapes from the end of the group and lowers the counter by count. For
        /// example, 10 shapes with count 3 leaves the counter 3 lower.
        /// </summary>
        private void BatchRemoveEndShapesFromScreen(VectorIDData<Shape, VectorGroup> data, int count)
        {
            data.Group.TrimShapesFromEnd(count);

            _onscreenShapeCount -= count;
        }

        #endregion

        #region Navigation

        public void TranslateAllVectorsDelta(double deltaXWorldSpace, double deltaYWorldSpace)
        {
            var pt = new Point(deltaXWorldSpace, deltaYWorldSpace);

            // The Y delta is negated before it is applied, so a world delta of (5, 3) is passed to
            // the transform as (5, -3).
            var y = -pt.Y;

            TransformationFromBase = Matrix3x3DTransformationHelpers.TranslateScaleSensitiveSafe(TransformationFromBase, pt.X, y);
        }

        public void Zoom(Point centerOnScreenPixel, double scale)
        {
            // Scales the current transform by scale about the given screen pixel rather than about
            // the origin.
            TransformationFromBase = Matrix3x3DTransformationHelpers.ScaleSafe(TransformationFromBase, scale, centerOnScreenPixel.X, centerOnScreenPixel.Y);
        }

        public void ResetAllVectorTranslation()
        {
            // Resets only the translation part of TransformationFromBase and leaves the scale as
            // it is.
            TransformationFromBase = Matrix3x3DTransformationHelpers.ResetTranslationSafe(TransformationFromBase);
        }

        public void ResetZoom()
        {
        }

        #endregion

        #region Z Index

        /// <summary>
        /// An id equal to 0 is ignored. Otherwise the new z-index is stored on the record and
        /// applied to the group on the canvas, both inside the queued delegate.
        /// </summary>
        public void SetVectorZIndex(VectorID id, int zIdx)
        {
            if (id == 0)
                return;

            var d = _vectorData[id];

            var package = SetVectorZIndexDataPackage.Pool.Acquire();
            package.Data = d;
            package.ZIndex = zIdx;
            package.VectorManager = this;
            QueueChange(delegate (object model)
            {
                if (model is not SetVectorZIndexDataPackage package)
                    throw new InvalidOperationException();

                // Despite its name, id here is the VectorIDData record taken from the package.
                var id = package.Data;
                var zIdx = package.ZIndex;
                var mgr = package.VectorManager;
                id.ZIndex = zIdx;
                mgr._canvas.SetZIndex(id.Group, zIdx);
                SetVectorZIndexDataPackage.Pool.Return(package);
            }, package, d.Group, d.Type);
        }

        /// <summary>
        /// Makes the same check for 0 and then calls SetVectorZIndex, so the vector must still be
        /// in _vectorData.
        /// </summary>
        public void TrySetVectorZIndex(VectorID id, int zIdx)
        {
            if (id == 0)
                return;

            SetVectorZIndex(id, zIdx);
        }

        #endregion

        #region Onscreen Shape Counting

        private int GetOnScreenTexts(ILabelDefinition def, Extent screen)
        {
            return 1;
        }

        private int GetOnScreenPoints(Point pt, Extent screen)
        {
            return 1;
        }

        /// <summary>
        /// Counts 1 when the coordinate lies inside screen and 0 otherwise.
        /// </summary>
        private int GetOnScreenPoints(double x, double y, Extent screen)
        {
            return screen.Contains(x, y) ? 1 : 0;
        }

        private int GetOnScreenPoints<T>(T pts, Extent screen) where T : IReadOnlyList<Point>
        {
            return pts.Count;
        }

        private int GetOnScreenPoints(Segment seg, Extent screen)
        {
            return GetOnScreenPoints(seg.A, screen) + GetOnScreenPoints(seg.B, screen);
        }

        /// <summary>
        /// Counts the coordinate pairs inside screen, pairing xs[i] with ys[i]. Both lists are
        /// indexed by xs.Count, so ys must have at least as many entries.
        /// </summary>
        private int GetOnScreenPoints(IReadOnlyList<double> xs, IReadOnlyList<double> ys, Extent screen)
        {
            var ct = 0;
            for (int i = 0; i < xs.Count; i++)
            {
                if (screen.Contains(xs[i], ys[i]))
                    ct++;
            }
            return ct;
        }

        #region Lines

        /// <summary>
        /// Returns 0 or 1 and stops at the first segment that clips to screen. For example, five
        /// segments with the second and fourth visible give 1.
        /// </summary>
        private static int GetOnScreenLines(IReadOnlyList<Segment> segs, Extent screen)
        {
            var ct = 0;
            for (int i = 0; i < segs.Count; i++)
            {
                if (segs[i].ClipToExtent(screen))
                {
                    ct++;
                    break;
                }
            }
            return ct;
        }

        /// <summary>
        /// Counts the lists that have at least one visible segment. For example, three lists of
        /// which two have a visible segment give 2.
        /// </summary>
        private static int GetOnScreenLines(IReadOnlyList<IReadOnlyList<Segment>> segsList, Extent screen)
        {
            var ct = 0;
            for (int l = 0; l < segsList.Count; l++)
            {
                var segs = segsList[l];
                for (int i = 0; i < segs.Count; i++)
                {
                    if (segs[i].ClipToExtent(screen))
                    {
                        ct++;
                        break;
                    }
                }
            }
            return ct;
        }

        private int GetOnScreenLines<T>(T t, Extent extent) where T : IReadOnlyList<Point>
        {
            return 1;
        }

        private static int GetOnScreenLines<T>(IReadOnlyList<T> ts, Extent screen) where T : IReadOnlyList<Point>
        {
            return 1;
        }

        #endregion

        #region Polygon

        private int GetOnScreenPolygons<T>(T t, Extent screen) where T : IReadOnlyList<Point>
        {
            return 1;
        }

        #endregion

        #region Segment

        private int GetOnScreenSegments(Point pt, Extent screen)
        {
            return 0;
        }

        private int GetOnScreenSegments(Segment seg, Extent screen)
        {
            // Gives 1 when the segment clips to the screen extent and 0 otherwise.
            return seg.ClipToExtent(screen) ? 1 : 0;
        }

        /// <summary>
        /// Unlike GetOnScreenLines, this counts every visible segment, so five segments with two
        /// visible give 2.
        /// </summary>
        private int GetOnScreenSegments(IReadOnlyList<Segment> segments, Extent screen)
        {
            var ct = 0;
            for (int i = 0; i < segments.Count; i++)
            {
                if (segments[i].ClipToExtent(screen))
                    ct++;
            }
            return ct;
        }

        private int GetOnScreenSegments<T>(T line, Extent screen) where T : Polyline
        {
            // A polyline is counted through its Segments list, so the result is its number of
            // visible segments.
            return GetOnScreenSegments(line.Segments, screen);
        }

        #endregion

        #endregion

        #region Dynamically Cache Vector

        private void ClearCachedData(VectorID id)
        {
            // DataCache holds whatever the vector was last drawn from, and RedrawFromCachedData
            // treats a null cache as an empty vector.
            _vectorData[id].DataCache = null;
        }

        private void UpdateCachedData<T>(VectorID id, T t)
        {
            _vectorData[id].DataCache = t;
        }

        private void UpdateCachedData<T>(VectorID id, IReadOnlyList<T> ts)
        {
            _vectorData[id].DataCache = ts;
        }

        private void UpdateCachedData<T>(VectorID id, IReadOnlyList<T> xs, IReadOnlyList<T> ys)
        {
            // The coordinate lists are stored together as a single (xs, ys) tuple.
            _vectorData[id].DataCache = (xs, ys);
        }

        /// <summary>
        /// Redraws every tracked vector from its cached data, skipping vectors already queued for
        /// delete.
        /// </summary>
        public void RedrawAllFromCachedData(VectorManagerRedrawReason reason = VectorManagerRedrawReason.Unknown)
        {
            foreach (var kvp in _vectorData)
            {
                var v = kvp.Value;

                if (v.QueuedForDelete)
                    continue;

                RedrawFromCachedData(v);
            }
        }

        /// <summary>
        /// Dispatches on the runtime type of the cached data. A null cache clears the vector
        /// through TryClearVector. The type tests run in order and the first match wins, so the
        /// order decides which overload handles a value that fits more than one test. A type
        /// matching none of them throws NotImplementedException.
        /// </summary>
        public void RedrawFromCachedData(VectorIDData<Shape, VectorGroup> data)
        {
            var id = data.ID;

            var d = data.DataCache;

            if (d == null)
            {
                TryClearVector(ref id);
                return;
            }

            if (d is IReadOnlyList<Polygon> pp)
                RedrawVector(id, pp);
            else if (d is Polygon p)
                RedrawVector(id, p);
            else if (d is ComplexPolygon complex)
                RedrawVector(id, complex);
            else if (d is IReadOnlyList<ComplexPolygon> complexes)
                RedrawVector(id, complexes);
            else if (d is IReadOnlyList<ImmutableMultiPartPolygon> imp)
                RedrawVector(id, imp);
            else if (d is IReadOnlyList<Polyline> pl)
                RedrawVector(id, pl);
            else if (d is Polyline line)
                RedrawVector(id, line);
            else if (d is IReadOnlyList<Segment> segs)
                RedrawVector(id, segs);
            else if (d is Segment seg)
                RedrawVector(id, seg);
            else if (d is IReadOnlyList<Point> pts)
                RedrawVector(id, pts);
            else if (d is Point pt)
                RedrawVector(id, pt);
            else if (d is ILabelDefinition ltxt)
                RedrawTextVector(id, ltxt);
            else if (d is IReadOnlyList<ILabelDefinition> ltxts)
                RedrawTextVector(id, ltxts);
            else if (d is IReadOnlyList<Memory<Point>> mm)
                RedrawVector(id, mm);
            else if (d is Memory<Point> m)
                RedrawVector(id, m);
            else
                throw new NotImplementedException();
        }

        #endregion

        #region Track Animation

        public PolylineVectorAnimation TrackAnimation(Polyline pl)
        {
            // Each call creates a new animation bound to this manager for the given polyline.
            return new PolylineVectorAnimation(this, pl);
        }

        #endregion

        #region Validation

        private void ValidateVectorMapDoesNotContain(VectorID id)
        {
            // Throws when the id is already present in _vectorData.
            if (_vectorData.ContainsKey(id))
                throw new ArgumentException("This vector has already been added.");
        }

        private void ValidateVectorMapContains(VectorID id)
        {
            // Throws when the id is not present in _vectorData.
            if (!_vectorData.ContainsKey(id))
                throw new ArgumentException("This vector is not currently being tracked.");
        }

        #endregion

        #region Scaling and Optimizations

        private Extent GetClipExtent()
        {
            // The clip extent is the currently visible world extent taken at ratio 2 around its
            // center.
            return _getVisibleWorldExtent.Invoke().RatioAroundCenter(2d);
        }

        /// <summary>
        /// Sorts a mixed list of vector objects into typed lists. Each output list stays null until
        /// its first item arrives, so callers must check each list for null. A null input list
        /// leaves all five null, and null entries are skipped. A Mesh contributes its Perimeter as
        /// a polygon. Any other type throws NotImplementedException.
        /// </summary>
        private void ParseVectors(IList<object> vectors, out List<Point> points, out List<Segment> segments, out List<Polyline> polylines, out List<Polygon> polygons, out List<ComplexPolygon> complexPolygons)
        {
            points = null;
            segments = null;
            polygons = null;
            polylines = null;
            complexPolygons = null;
            if (vectors == null)
                return;
            for (int i = 0; i < vectors.Count; i++)
            {
                var vec = vectors[i];
                if (vec != null)
                {
                    if (vec is Polygon poly)
                    {
                        if (polygons == null)
                            polygons = new List<Polygon>();
                        polygons.Add(poly);
                    }
                    else if (vec is Polyline line)
                    {
                        if (polylines == null)
                            polylines = new List<Polyline>();
                        polylines.Add(line);
                    }
                    else if (vec is Segment seg)
                    {
                        if (segments == null)
                            segments = new List<Segment>();
                        segments.Add(seg);
                    }
                    else if (vec is Point pt)
                    {
                        if (points == null)
                            points = new List<Point>();
                        points.Add(pt);
                    }
                    else if (vec is Mesh m)
                    {
                        if (polygons == null)
                            polygons = new List<Polygon>();
                        polygons.Add(m.Perimeter);
                    }
                    else if (vec is ComplexPolygon cm)
                    {
                        if (complexPolygons == null)
                            complexPolygons = new List<ComplexPolygon>();
                        complexPolygons.Add(cm);
                    }
                    else
                        throw new NotImplementedException(vec.GetType().ToString() + " is an unknown vector type to render.");
                }
            }
        }

        #endregion
        
        #region Dynamic Vectors

        private void TryUpdateDynamicVectors()
        {
            // A full redraw happens when no extent has been recorded yet, or when M11 or M21 of
            // the transform changed since the last redraw.
            if (_lastDynamicVectorUpdateExtent.IsNull() || _lastDynamicVectorUpdateTransformation.M11 != TransformationFromBase.M11 || _lastDynamicVectorUpdateTransformation.M21 != TransformationFromBase.M21)
            {
                RedrawAllDynamicVectors();
                return;
            }

            var ex = _getVisibleWorldExtent.Invoke();
            var ww = ex.Width;
            var hh = ex.Height;

            var p = ex.UpperLeft;
            var p2 = _lastDynamicVectorUpdateExtent.UpperLeft;

            // Otherwise a redraw happens only after the upper-left corner has moved by at least
            // half the visible width or height. For example, with a width of 1000 a shift of 400
            // does nothing, while a shift of 500 redraws.
            if (Math.Abs(p.X - p2.X) >= ww / 2d || Math.Abs(p.Y - p2.Y) >= hh / 2d)
            {
                RedrawAllDynamicVectors();
            }
        }

        private void RedrawAllDynamicVectors()
        {
            if (_vectorData == null)
                return;
            // The transform and extent are recorded before redrawing, so the next
            // TryUpdateDynamicVectors call compares against the state drawn here.
            _lastDynamicVectorUpdateTransformation = TransformationFromBase;
            _lastDynamicVectorUpdateExtent = _getVisibleWorldExtent.Invoke();
            foreach (var kvp in _vectorData)
            {
                var id = kvp.Value;
                // Only vectors with a dynamic data source are redrawn here, each from its cached
                // data.
                if (id.UsingDynamicDataSource)
                    RedrawFromCachedData(id);
            }
        }

        #endregion

        #region Metadata

        public List<IMetadataBase> GetMetadata()
        {
            // Reports two counts: the number of tracked ids in _vectorData and the running
            // _onscreenShapeCount.
            var list = new List<IMetadataBase>
            {
                new NumericalMetaData("Tracked VectorIDs", _vectorData.Count),
                new NumericalMetaData("Rendered Shapes", _onscreenShapeCount)
            };

            return list;
        }

        #endregion

        #region Dynamic Vectors

        /// <summary>
        /// Installs the data source, redraws the vector from it at once and then invalidates the
        /// canvas so the result is shown.
        /// </summary>
        public void SetVectorDynamicDataSource(VectorID id, Func<object> dynamicDataFunc)
        {
            _vectorData[id].SetDynamicDataSource(dynamicDataFunc);

            ForceRedrawDynamicDataSourceVector(id);

            Canvas.Invalidate();
        }

        public void ForceRedrawDynamicDataSourceVector(VectorID id)
        {
            var dd = _vectorData[id];

            // Only vectors with a dynamic data source can be redrawn this way; any other vector
            // throws InvalidOperationException.
            if (dd.UsingDynamicDataSource)
            {
                RedrawFromCachedData(dd);
            }
            else
            {
                throw new InvalidOperationException("This vector does not have a dynamic data source.");
            }
        }

        #endregion

        #region Clipping

        public void SetVectorClipExtent(VectorID id, Memory<Point> extent)
        {
            var span = extent.Span;

            var g = _vectorData[id].Group;

            // The group's ClipExtent array is reallocated only when it is empty or its length
            // differs from extent. Otherwise it is overwritten in place, so a 4-point extent set
            // on a group that already holds 4 points reuses the same storage.
            if (g.ClipExtent.IsEmpty || g.ClipExtent.Length != extent.Length)
            {
                g.ClipExtent = new Point[extent.Length];
            }

            var td = g.ClipExtent.Span;
            for (int i = 0; i < extent.Length; i++)
            {
                // Each point is mapped through BaseTransform before it is stored, so the group
                // holds transformed coordinates rather than the points passed in.
                td[i] = BaseTransform.Transform(span[i]);
            }
        }

        #endregion
    }
}
