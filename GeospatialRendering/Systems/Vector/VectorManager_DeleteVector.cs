/*
 * Deleting a vector removes it from the canvas and the map, marks its data disposed, and recycles
 * its group and shapes into the static pools. DeleteVector checks the entry under the _vectorData
 * lock, then copies the manager, entry, ID and current RenderState into a pooled
 * DeleteVectorDataPackage. It passes that package to a static action through ExecuteNodeAsync.
 * When the action runs, it repeats the state check and then tears the entry down in a fixed order:
 * detach the group, remove the ID, clear symbology, mark disposed, recycle the group, then recycle
 * the shape array and each shape by type.
 */
using Geospatial.Systems.Shapes;
using System;
using Utility.PushPull.Extensions;
using Utility.VisualElements;
using System.Runtime.CompilerServices;
using Geospatial.Systems;
using Utility.Metadata;
using Geospatial.VirtualTree;
using Geospatial.Rasters.Convolution;
using System.Buffers;
using Utility.Loops;
using Utility.Metadata.Backing;

namespace Geospatial.Rendering.Systems.Vector
{
    public partial class VectorManager<VectorCanvas, Shape, ContiguousPolygonCollection, ContiguousMultiPolygonCollection, SegmentShape, ContiguousLineCollection, ContiguousEllipseCollection, TextShape, VectorGroup, TransformSystem> : IVectorManager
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
        /// Null, unknown or changed vectors are rejected here, synchronously. Only a vector that
        /// passes these checks has its teardown queued.
        /// </summary>
        public void DeleteVector(VectorID id)
        {
            if (id == null)
                throw new ArgumentNullException();

            lock (_vectorData)
            {
                if (_vectorData.TryGetValue(id, out var vd))
                {


                    // Unlike ClearVectorData, the vector's RenderState must equal the manager's
                    // current RenderState. A vector whose state differs, or one already disposed,
                    // cannot be deleted. QueuedForDelete is not checked here.
                    if (vd.RenderState != RenderState || vd.IsDisposed)
                        throw new InvalidOperationException("Failed to delete a vector because it has changed after deleting.");

                    // CachedRenderState takes the manager's value, which the check above has just
                    // shown to equal vd.RenderState.
                    var package = DeleteVectorDataPackage.Pool.Rent();
                    package.VectorManager = this;
                    package.Data = vd;
                    package.ID = id;
                    package.CachedRenderState = RenderState;

                    // ExecuteNodeAsync receives only the package. Clear, by contrast, also passes
                    // the group and type to QueueChange.
                    ExecuteNodeAsync(
                       static model =>
                       {
                           if (!(model is DeleteVectorDataPackage package))
                           {
                               throw new ArgumentException();
                           }

                           var manager = package.VectorManager;
                           var vd = package.Data;
                           var id = package.ID;

                           // Example: the cached value is 7 and the vector now reports 8, so this
                           // throws before anything is removed, and the vector stays in both the
                           // canvas and the map.
                           if (vd.RenderState != package.CachedRenderState || vd.IsDisposed)
                               throw new InvalidOperationException("Failed to delete a vector because it has changed after deleting.");

                           // This call comes before any removal. If it throws, the canvas, the map
                           // and the group are all left as they were.
                           manager.ValidateVectorMapContains(id);

                           (manager.Canvas as VectorCanvas).RemoveChild_NoQueue(vd.Group);
                           // By this point the group has already been detached from the canvas.
                           // The ID is then removed under the _vectorData lock, taken again here
                           // because this delegate runs outside the lock block of DeleteVector. On
                           // the same thread, re-entering a Monitor lock is allowed.
                           lock (manager._vectorData) manager._vectorData.Remove(id);
                           vd.QueueSymbology = null;
                           vd.Symbology = null;
                           // A clear or delete action queued earlier for this same entry checks
                           // IsDisposed and throws instead of touching the recycled group.
                           vd.IsDisposed = true;
                           // The group's internal resources are released and its children cleared
                           // before it goes back to _vectorGroupPool, so the next renter gets an
                           // empty group.
                           vd.Group.DisposeInternalResources();
                           vd.Group.Clear();

                           VectorManager<VectorCanvas, Shape, ContiguousPolygonCollection, ContiguousMultiPolygonCollection, SegmentShape, ContiguousLineCollection, ContiguousEllipseCollection, TextShape, VectorGroup, TransformSystem>._vectorGroupPool.Return(vd.Group);

                           // A vector with no OriginalShapeCache skips shape recycling; only its
                           // group goes back to a pool.
                           if (vd.OriginalShapeCache is not null)
                           {
                               // The array is stored in _shapeArrayCache under its own length. For
                               // example, an array of 16 shapes goes to slot 16 and replaces
                               // whatever array was kept there. The shapes it still references are
                               // returned to their pools below.
                               manager._shapeArrayCache[vd.OriginalShapeCache.Length] = vd.OriginalShapeCache;

                               // Each VectorType maps to one pool. Collection shapes get
                               // DisposeInternalResources before they are returned, while segments
                               // and text are returned by a direct cast. An element of the wrong
                               // type, or an unlisted VectorType, throws NotImplementedException.
                               // By then, earlier elements may already be back in their pool.
                               switch (vd.Type)
                               {
                                   case VectorType.Point:
                                       // The count comes from CurrentlyUsedShapeCache.Length,
                                       // while the shapes are read from OriginalShapeCache at the
                                       // same indexes. For example, with 3 used shapes in an
                                       // original array of 16, indexes 0 to 2 are returned.
                                       for (int i = 0; i < vd.CurrentlyUsedShapeCache.Length; i++)
                                       {
                                           if (vd.OriginalShapeCache[i] is ContiguousEllipseCollection temp)
                                           {
                                               temp.DisposeInternalResources();
                                               _ellipseCollectionPool.Return((ContiguousEllipseCollection)vd.OriginalShapeCache[i]);
                                           }
                                           else
                                           {
                                               throw new NotImplementedException();
                                           }
                                       }
                                       break;
                                   case VectorType.Segment:

                                       for (int i = 0; i < vd.CurrentlyUsedShapeCache.Length; i++)
                                       {
                                           // A direct cast, so an element that is not a
                                           // SegmentShape fails with InvalidCastException rather
                                           // than NotImplementedException.
                                           _segmentPool.Return((SegmentShape)vd.OriginalShapeCache[i]);

                                       }
                                       break;
                                   case VectorType.Line:
                                       for (int i = 0; i < vd.CurrentlyUsedShapeCache.Length; i++)
                                       {
                                           if (vd.OriginalShapeCache[i] is ContiguousLineCollection temp)
                                           {
                                               temp.DisposeInternalResources();
                                               _lineCollectionPool.Return((ContiguousLineCollection)vd.OriginalShapeCache[i]);
                                           }
                                           else
                                           {
                                               throw new NotImplementedException();
                                           }
                                       }
                                       break;
                                   case VectorType.Polygon:
                                       for (int i = 0; i < vd.CurrentlyUsedShapeCache.Length; i++)
                                       {
                                           if (vd.OriginalShapeCache[i] is ContiguousPolygonCollection temp)
                                           {
                                               temp.DisposeInternalResources();
                                               _polygonCollectionPool.Return((ContiguousPolygonCollection)vd.OriginalShapeCache[i]);
                                           }
                                           else
                                           {
                                               throw new NotImplementedException();
                                           }
                                       }
                                       break;
                                   case VectorType.Text:
                                       for (int i = 0; i < vd.CurrentlyUsedShapeCache.Length; i++)
                                       {
                                           // Text shapes are returned by direct cast as well, so a
                                           // wrong element type fails with InvalidCastException.
                                           _textPool.Return((TextShape)vd.OriginalShapeCache[i]);
                                       }
                                       break;
                                   case VectorType.ComplexPolygon:
                                       for (int i = 0; i < vd.CurrentlyUsedShapeCache.Length; i++)
                                       {
                                           if (vd.OriginalShapeCache[i] is ContiguousMultiPolygonCollection temp)
                                           {
                                               temp.DisposeInternalResources();
                                               _complexPolygonCollectionPool.Return((ContiguousMultiPolygonCollection)vd.OriginalShapeCache[i]);
                                           }
                                           else
                                           {
                                               throw new NotImplementedException();
                                           }
                                       }
                                       break;

                                   default:
                                       throw new NotImplementedException();
                               }
                           }

                           // The package is returned only after the action has finished reading
                           // all of its fields.
                           DeleteVectorDataPackage.Pool.Return(package);

                       }
                       , package

                        );
                }
                else
                {
                    string x = null;
                    x.ArgumentCheckNullOrWhiteSpace(nameof(id));
                    throw new InvalidOperationException($"No vector within the map exists with the vector ID {id}");
                }
            }
        }
    }
}
