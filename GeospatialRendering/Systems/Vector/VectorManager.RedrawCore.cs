/*
 * Redraws a stored vector by picking a typed redraw routine from the type recorded for its id. A
 * chain of InternalRedrawVector overloads reduces every callback and input to index-based payload
 * tuples. The innermost overload bumps the vector's render state, fills a pooled package and
 * queues a change. When the change runs, it drops itself if a newer action has bumped the state
 * since. Otherwise it sizes the vector's shape cache to the total shape count for the current clip
 * extent and hands each input its own slice of shapes to update. UpdateShapeCache grows, reuses or
 * trims the backing shape arrays, keeps spare arrays in a cache keyed by length, and adds or
 * removes shapes on the group's screen to match.
 */
using System;
using System.Buffers;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Runtime.CompilerServices;
using Geospatial.Rasters.Convolution;
using Geospatial.Systems.Shapes;
using Geospatial.Vectors;
using Microsoft.Extensions.Logging;
using Utility.VisualElements;

namespace Geospatial.Rendering.Systems.Vector;

/// This part of VectorManager contains redraw methods.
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
    #region Redraw Methods

    /// <summary>
    /// Loads the complex polygons into the shape's contiguous point buffer, then maps the buffer's
    /// points through the transform in place, so the stored points end up in transformed
    /// coordinates rather than the input ones.
    /// </summary>
    private static void UpdateComplexPolygons<T>(Shape shape, IReadOnlyList<T> pl, Matrix3x3D transform)
        where T : ComplexPolygon
    {
        // Only the multi-polygon collection shape kind can hold complex polygons; any other shape
        // throws ArgumentException.
        if (shape is not ContiguousMultiPolygonCollection mc)
        {
            throw new ArgumentException("Type mismatch.");
        }

        mc.SetComplexPolygons(pl);

        // The loop is bounded by PointCount rather than the span length, so only that many leading
        // points are transformed.
        var points = mc.Points.Span;
        for (int i = 0; i < mc.PointCount; i++)
        {
            // In debug builds these asserts check that no NaN X coordinate enters or leaves the
            // transform.
            Debug.Assert(!double.IsNaN(points[i].X));
            points[i] = transform.Transform(points[i]);
            Debug.Assert(!double.IsNaN(points[i].X));
        }
    }

    #region RedrawVector

    /// <summary>
    /// Each RedrawVector overload chooses the typed redraw from the type stored in _vectorData for
    /// id. A vector type without a branch in the switch throws NotImplementedException, so each
    /// input kind works only with the vector types listed in its own switch.
    /// </summary>
    private void RedrawVector(VectorID id, Point point)
    {
        switch (_vectorData[id].Type)
        {
            case VectorType.Point:
                RedrawPointVector(id, point);
                break;

            case VectorType.Segment:
                RedrawSegmentVector(id, point);
                break;

            default:
                throw new NotImplementedException();
        }
    }

    private void RedrawVector(VectorID id, IReadOnlyList<Point> points)
    {
        switch (_vectorData[id].Type)
        {
            case VectorType.Point:
                RedrawPointVector(id, points);
                break;

            case VectorType.Segment:
                RedrawSegmentVector(id, points);
                break;

            default:
                throw new NotImplementedException();
        }
    }

    private void RedrawVector(VectorID id, Segment seg)
    {
        switch (_vectorData[id].Type)
        {
            case VectorType.Segment:
                RedrawSegmentVector(id, seg);
                break;

            default:
                throw new NotImplementedException();
        }
    }

    private void RedrawVector(VectorID id, IReadOnlyList<Segment> segments)
    {
        switch (_vectorData[id].Type)
        {
            case VectorType.Segment:
                RedrawSegmentVector(id, segments);
                break;

            default:
                throw new NotImplementedException();
        }
    }

    /// <summary>
    /// Polyline input cannot redraw a Polygon vector and throws NotSupportedException, unlike the
    /// unlisted types, which throw NotImplementedException.
    /// </summary>
    private void RedrawVector(VectorID id, Polyline pl)
    {
        switch (_vectorData[id].Type)
        {
            case VectorType.Point:
                RedrawPointVector(id, pl);
                break;

            case VectorType.Segment:
                RedrawSegmentVector(id, pl);
                break;

            case VectorType.Line:
                RedrawLineVector(id, pl);
                break;

            case VectorType.Polygon:
                throw new NotSupportedException();

            default:
                throw new NotImplementedException();
        }
    }

    private void RedrawVector(VectorID id, IReadOnlyList<Polyline> lines)
    {
        switch (_vectorData[id].Type)
        {
            case VectorType.Point:
                RedrawPointVector(id, lines);
                break;

            case VectorType.Segment:
                RedrawSegmentVector(id, lines);
                break;

            case VectorType.Line:
                RedrawLineVector(id, lines);
                break;

            case VectorType.Polygon:
                throw new NotSupportedException();

            default:
                throw new NotImplementedException();
        }
    }

    private void RedrawVector(VectorID id, Polygon polygon)
    {
        switch (_vectorData[id].Type)
        {
            case VectorType.Point:
                RedrawPointVector(id, polygon);
                break;

            case VectorType.Segment:
                RedrawSegmentVector(id, polygon);
                break;

            case VectorType.Line:
                RedrawLineVector(id, polygon);
                break;

            case VectorType.Polygon:
                RedrawPolygonVector(id, polygon);
                break;

            default:
                throw new NotImplementedException();
        }
    }

    private void RedrawVector(VectorID id, IReadOnlyList<Polygon> polygons)
    {
        switch (_vectorData[id].Type)
        {
            case VectorType.Point:
                RedrawPointVector(id, polygons);
                break;

            case VectorType.Segment:
                RedrawSegmentVector(id, polygons);
                break;

            case VectorType.Line:
                RedrawLineVector(id, polygons);
                break;

            case VectorType.Polygon:
                RedrawPolygonVector(id, polygons);
                break;

            default:
                throw new NotImplementedException();
        }
    }

    private void RedrawVector(VectorID id, ComplexPolygon polygon)
    {
        switch (_vectorData[id].Type)
        {
            case VectorType.ComplexPolygon:
                RedrawComplexPolygonVector(id, polygon);
                break;

            default:
                throw new NotImplementedException();
        }
    }

    private void RedrawVector(VectorID id, IReadOnlyList<ComplexPolygon> polygons)
    {
        switch (_vectorData[id].Type)
        {
            case VectorType.ComplexPolygon:
                RedrawComplexPolygonVector(id, polygons);
                break;

            default:
                throw new NotImplementedException();
        }
    }

    /// <summary>
    /// Immutable multi-part polygons are accepted only for ComplexPolygon vectors.
    /// </summary>
    private void RedrawVector(VectorID id, IReadOnlyList<ImmutableMultiPartPolygon> polygons)
    {
        switch (_vectorData[id].Type)
        {
            case VectorType.ComplexPolygon:
                RedrawComplexPolygonVector(id, polygons);
                break;
            default:
                throw new NotImplementedException();
        }
    }

    private void RedrawVector(VectorID id, IReadOnlyList<Memory<Point>> lines)
    {
        switch (_vectorData[id].Type)
        {
            case VectorType.Line:
                RedrawLineVector(id, lines);
                break;

            case VectorType.Polygon:
                RedrawPolygonVector(id, lines);
                break;

            default:
                throw new NotImplementedException();
        }
    }

    private void RedrawVector(VectorID id, Memory<Point> lines)
    {
        switch (_vectorData[id].Type)
        {
            case VectorType.Point:
                RedrawPointVector(id, lines);
                break;

            case VectorType.Polygon:
                // A single point buffer for a Polygon vector is wrapped in a one-element array, so
                // the list-taking polygon redraw handles it as a list of one line.
                RedrawPolygonVector(id, new[] { lines });
                break;

            case VectorType.Line:
                RedrawLineVector(id, lines);
                break;

            default:
                throw new NotImplementedException();
        }
    }

    #endregion

    #region InternalRedrawVector

    /// <summary>
    /// These four overloads adapt a callback that updates one Shape into one that receives a
    /// Memory&lt;Shape&gt; slice. The adapter passes only Span[0] of the slice, so any further
    /// shapes in the slice are left untouched. The adapter lambdas capture nothing; the caller's
    /// callback travels as the payload.
    /// </summary>
    private void InternalRedrawVector<T>(VectorID id, IReadOnlyList<T> vectors, Func<Shape> InitializeShapeFunc, Action<Shape, T, Matrix3x3D> UpdateShapeFunc, Func<T, Extent, int> GetNumberOfRequiredShapes)
    {
        InternalRedrawVector
            (id, vectors,
             InitializeShapeFunc,
             (shapeMem, t, payload, transform) => payload(shapeMem.Span[0], t, transform),
             UpdateShapeFunc,
             GetNumberOfRequiredShapes);
    }

    private void InternalRedrawVector<T>(VectorID id, T vector, Func<Shape> InitializeShapeFunc, Action<Shape, T, Matrix3x3D> UpdateShapeFunc, Func<T, Extent, int> GetNumberOfRequiredShapes)
    {
        InternalRedrawVector
            (id, vector,
             InitializeShapeFunc,
             (shapeMem, t, payload, transform) => payload(shapeMem.Span[0], t, transform),
             UpdateShapeFunc,
             GetNumberOfRequiredShapes);
    }

    private void InternalRedrawVector<T, K>(VectorID id, IReadOnlyList<T> vectors, Func<Shape> InitializeShapeFunc, Action<Shape, T, K, Matrix3x3D> UpdateShapeFunc, K updateShapeFuncPayload,
                                            Func<T, Extent, int> GetNumberOfRequiredShapes)
    {
        // Here the payload is a tuple of the caller's callback and its extra argument, unpacked as
        // Item1 and Item2 when the shape is updated.
        InternalRedrawVector
            (id, vectors,
             InitializeShapeFunc,
             (shapeMem, t, payload, transform) => payload.Item1(shapeMem.Span[0], t, payload.Item2, transform),
             (updateShapeFunc: UpdateShapeFunc, updateShapeFuncPayload),
             GetNumberOfRequiredShapes);
    }

    private void InternalRedrawVector<T, K>(VectorID id, T vector, Func<Shape> InitializeShapeFunc, Action<Shape, T, K, Matrix3x3D> UpdateShapeFunc, K updateShapeFuncPayload,
                                            Func<T, Extent, int> GetNumberOfRequiredShapes)
    {
        InternalRedrawVector
            (id, vector,
             InitializeShapeFunc,
             (shapeMem, t, payload, transform) => payload.Item1(shapeMem.Span[0], t, payload.Item2, transform),
             (updateShapeFunc: UpdateShapeFunc, updateShapeFuncPayload),
             GetNumberOfRequiredShapes);
    }

    /// <summary>
    /// These overloads bind the inputs into the payloads, so the core method works only with
    /// indices. For a list, index i selects vectors[i] for both the shape count and the update.
    /// </summary>
    private void InternalRedrawVector<T>(VectorID id, IReadOnlyList<T> vectors, Func<Shape> InitializeShapeFunc, Action<Memory<Shape>, T, Matrix3x3D> UpdateShapeFunc, Func<T, Extent, int> GetNumberOfRequiredShapes)
    {
        var data = _vectorData[id];

        InternalRedrawVector
            (data, vectors.Count,
             InitializeShapeFunc,
             (shapeMem, index, payload, transform) => payload.Item1(shapeMem, payload.Item2[index], transform),

             (UpdateShapeFunc, vectors),

             (index, screen, payload) => payload.Item1(payload.Item2[index], screen),
             (GetNumberOfRequiredShapes, vectors));
    }

    private void InternalRedrawVector<T>(VectorID id, T vector, Func<Shape> InitializeShapeFunc, Action<Memory<Shape>, T, Matrix3x3D> UpdateShapeFunc, Func<T, Extent, int> GetNumberOfRequiredShapes)
    {
        var data = _vectorData[id];

        // With a single input the count is 1, and both lambdas ignore the index and use the vector
        // directly.
        InternalRedrawVector
            (data, 1,
             InitializeShapeFunc,
             (shapeMem, index, payload, transform) => payload.Item1(shapeMem, payload.Item2, transform),

             (UpdateShapeFunc, vector),

             (index, screen, payload) => payload.Item1(payload.Item2, screen),
             (GetNumberOfRequiredShapes, vector));
    }

    /// <summary>
    /// The three-item payload of callback, input list and extra argument lets the same extra
    /// argument reach the callback for every element.
    /// </summary>
    private void InternalRedrawVector<T, K>(VectorID id, IReadOnlyList<T> vectors, Func<Shape> InitializeShapeFunc, Action<Memory<Shape>, T, K, Matrix3x3D> UpdateShapeFunc, K updateShapeFuncPayload, Func<T, Extent, int> GetNumberOfRequiredShapes)
    {
        var data = _vectorData[id];

        InternalRedrawVector
            (data, vectors.Count,
             InitializeShapeFunc,
             (shapeMem, index, payload, transform) => payload.Item1(shapeMem, payload.Item2[index], payload.Item3, transform),

             (updateShapeFunc: UpdateShapeFunc, vectors: vectors, updateShapeFuncPayload: updateShapeFuncPayload),

             (index, screen, payload) => payload.getNumberOfRequiredShapes(payload.vectors[index], screen),
             (getNumberOfRequiredShapes: GetNumberOfRequiredShapes, vectors: vectors));
    }

    private void InternalRedrawVector<T, K>(VectorID id, T vector, Func<Shape> InitializeShapeFunc, Action<Memory<Shape>, T, K, Matrix3x3D> UpdateShapeFunc, K updateShapeFuncPayload,
                                            Func<T, Extent, int> GetNumberOfRequiredShapes)
    {
        var data = _vectorData[id];

        InternalRedrawVector
            (data, 1,
             InitializeShapeFunc,
             (shapeMem, index, payload, transform) => payload.Item1(shapeMem, payload.Item2, payload.Item3, transform),
             (updateShapeFunc: UpdateShapeFunc, vectors: vector, updateShapeFuncPayload: updateShapeFuncPayload),
             (index, screen, payload) => payload.getNumberOfRequiredShapes(payload.vectors, screen),
             (getNumberOfRequiredShapes: GetNumberOfRequiredShapes, vectors: vector));
    }

    /// <summary>
    /// Work is split between this call, which runs immediately, and a queued change that does the
    /// shape work later; the two are connected only through a pooled package.
    /// </summary>
    private void InternalRedrawVector<K, L>(VectorIDData<Shape, VectorGroup> data, int totalVectors,
                                            Func<Shape> initializeShapeFunc,
                                            Action<Memory<Shape>, int, K, Matrix3x3D> updateShapeFunc, K updateShapeFuncPayload,
                                            Func<int, Extent, L, int> getNumberOfRequiredShapes, L getNumberOfRequiredShapesPayload)
    {
        // A vector queued for deletion cannot be redrawn. The check runs before the render state
        // is bumped, so a rejected call leaves the state untouched.
        if (data.QueuedForDelete)
        {
            throw new InvalidOperationException("Redrawing deleted vector.");
        }

        // Bumping the render state and caching the new value is what lets an older queued redraw
        // detect that a newer action has superseded it.
        data.IncrementRenderState(VectorActionType.Redraw);
        var renderState = data.RenderState;

        // BaseTransform is read at queue time, so the queued work uses the transform as it was
        // when the redraw was requested.
        var package = RedrawVectorDataPackage<K, L>.Pool.Acquire();
        package.VectorManager = this;
        package.CachedRenderState = renderState;
        package.Data = data;
        package.TotalVectors = totalVectors;
        package.GetNumberOfRequiredShapes = getNumberOfRequiredShapes;
        package.InitializeShapeFunc = initializeShapeFunc;
        package.GetNumbRequiredShapesModel = getNumberOfRequiredShapesPayload;
        package.UpdateShapeModel = updateShapeFuncPayload;
        package.UpdateShapeFunc = updateShapeFunc;
        package.Transform = BaseTransform;

        // The lambda is static and cannot capture; all its state arrives through the package
        // object passed with it, together with the group and vector type.
        QueueChange(static model =>
        {
            // A model of any other type than the matching package throws
            // InvalidOperationException.
            var package = model as RedrawVectorDataPackage<K, L>;
            if(package is null)
            {
                throw new InvalidOperationException();
            }

            // Every field is copied to a local before Clear, because the package is wiped and may
            // be reused once it is back in the pool.
            var manager = package.VectorManager;
            var renderState = package.CachedRenderState;
            var data = package.Data;
            var totalVectors = package.TotalVectors;
            var getNumberOfRequiredShapes = package.GetNumberOfRequiredShapes;
            var initializeShapeFunc = package.InitializeShapeFunc;
            var getNumbRequiredShapesModel = package.GetNumbRequiredShapesModel;
            var updateShapeModel = package.UpdateShapeModel;
            var updateShapeFunc = package.UpdateShapeFunc;
            var transform = package.Transform;

            package.Clear();
            // Example: two redraws queued back to back raise the state to n+1 and n+2. When the
            // first runs, n+1 differs from n+2, so it returns its package and exits, and only the
            // second draws.
            if (renderState != data.RenderState)
            {
                // state has changed, not worth rendering
                RedrawVectorDataPackage<K, L>.Pool.Return(package);
                return;
            }

            manager.ValidateVectorMapContains(data.ID);

            // The clip extent is read when the change runs, not when it was queued, so shape
            // counts follow the view at that moment.
            var screen = manager.GetClipExtent();

            // The total is summed first so the cache is resized once, before any slice is handed
            // out.
            var totalShapes = 0;
            for (int i = 0; i < totalVectors; i++)
            {
                totalShapes += getNumberOfRequiredShapes(i, screen, getNumbRequiredShapesModel);
            }

            // r0 is exactly totalShapes long; the loop below slices it by a running offset.
            var r0 = manager.UpdateShapeCache(data, totalShapes, initializeShapeFunc);

            var rs = 0;
            for (int i = 0; i < totalVectors; i++)
            {
                // The count is requested a second time here, so getNumberOfRequiredShapes must
                // return the same value for the same index and extent as in the first pass, or the
                // slices will not line up with r0. Example: counts 2, 0, 3 give r0 of length 5 and
                // slices [0,2) and [2,5), and the zero-count input is skipped.
                var requiredShapes = getNumberOfRequiredShapes(i, screen, getNumbRequiredShapesModel);
                if (requiredShapes is 0)
                {
                    continue;
                }

                // A null update callback leaves the slice as it came from the cache.
                updateShapeFunc?.Invoke(r0.Slice(rs, requiredShapes), i, updateShapeModel, transform);

                rs += requiredShapes;
            }

            // Storing r0 gives the next UpdateShapeCache call the length to compare against.
            data.CurrentlyUsedShapeCache = r0;

            RedrawVectorDataPackage<K, L>.Pool.Return(package);
        }, package, data.Group, data.Type);
    }

    /// handles screen issues
    private Memory<Shape> UpdateShapeCache(VectorIDData<Shape, VectorGroup> data, int newShapeCount,
                                           Func<Shape> InitializeShapeFunc)
    {
        // Keeps the vector's shapes at newShapeCount by reusing existing shapes, creating new ones
        // with InitializeShapeFunc, and returning surplus shapes to the pool. With an unchanged
        // count it returns the current cache and does no work.
        if (newShapeCount == data.CurrentlyUsedShapeCache.Length)
        {
            return data.CurrentlyUsedShapeCache;
        }

        var cachedCount = data.CurrentlyUsedShapeCache.Length;
        var toAdd = newShapeCount - cachedCount;

        // The backing array is replaced only when it is missing or too short. Shrinking, and
        // growth within the current capacity, both reuse the current array.
        if(data.OriginalShapeCache is null || newShapeCount > data.OriginalShapeCache.Length)
        {
            // Capacity at least doubles: with 4 shapes cached and 5 needed, the target is 8. The
            // largest spare array is taken if it is at least that long, so a spare of length 16
            // would be reused.
            var suggestedIndex = Math.Max(newShapeCount, cachedCount * 2);
            // The code treats the last key of _shapeArrayCache as the largest spare array length
            // and the first key as the smallest; -1 marks an empty cache and never satisfies the
            // size check.
            var biggerIndex = _shapeArrayCache.Count <= 0 ? -1 : _shapeArrayCache.Keys[^1];
            Shape[] newArray;
            if(biggerIndex >= suggestedIndex)
            {
                newArray = _shapeArrayCache[biggerIndex];
                _shapeArrayCache.Remove(biggerIndex);
            }
            else
            {
                newArray = new Shape[suggestedIndex];
            }

            // copying to new array
            if(data.OriginalShapeCache is not null)
            {
                // Only the first cachedCount entries are live, so only those are copied. A reused
                // spare may still hold older references beyond that point; the fill below
                // overwrites them up to newShapeCount.
                Array.Copy(data.OriginalShapeCache, newArray, cachedCount);
                // The old array is kept as a spare when the cache has room or when it is longer
                // than the shortest spare, and a spare of equal length is replaced. Trimming then
                // drops the shortest entries. Example with a limit of 2 and spares of length 8 and
                // 16: an old array of 32 is added, then 8 is removed.
                if(_shapeArrayCache.Count != _shapeArrayCacheMaxSize || data.OriginalShapeCache.Length > _shapeArrayCache.First().Key)
                {
                    _shapeArrayCache[data.OriginalShapeCache.Length] = data.OriginalShapeCache;
                }

                while(_shapeArrayCache.Count > _shapeArrayCacheMaxSize)
                {
                    _shapeArrayCache.RemoveAt(0);
                }
            }
            data.OriginalShapeCache = newArray;
        }

        // mem covers only the live prefix; slots beyond newShapeCount in the backing array are
        // outside what callers see.
        var mem = data.OriginalShapeCache.AsMemory()[..newShapeCount];
        var span = mem.Span;

        // adding shapes to cache
        while(toAdd > 0)
        {
            // span[^toAdd] counts from the end of mem, so new shapes fill the slots after the
            // cached ones. For example, 3 cached and 5 needed gives toAdd 2, which fills index 3
            // and then index 4. When shrinking, toAdd is negative and nothing is created.
            var shape = InitializeShapeFunc();
            span[^toAdd] = shape;
            toAdd--;
        }

        // The group's capacity is set to the new count before the add loop runs. The add loop uses
        // the same from-the-end indexing, so new shapes are added to the screen in index order.
        var batchAddShape = newShapeCount - cachedCount;
        ((IVectorCanvas)data.Group).SetCapacity(newShapeCount);

        while (batchAddShape > 0)
        {
            var shape = span[^batchAddShape];
            AddShapeToScreen(data, shape);
            batchAddShape--;
        }

        // After the add loop, a positive difference has counted down to 0, so this value is
        // positive only when the count shrank. Example: 5 cached and 2 needed gives 3, so the
        // shapes at indices 2, 3 and 4 go back to the pool and BatchRemoveEndShapesFromScreen is
        // asked to remove 3.
        var batchRemoveShape = -batchAddShape;
        if(batchRemoveShape > 0)
        {
            for (int i = 0; i < batchRemoveShape; i++)
            {
                ReturnShapeToPool(data.Type, data.OriginalShapeCache[newShapeCount + i]);
            }

            BatchRemoveEndShapesFromScreen(data, batchRemoveShape);
        }

        // return set of only shapes which will be used - span[start..end]
        return mem;
    }
    #endregion

    #endregion
}
