/*
 * Clearing a vector empties its cached shapes, symbology and group contents but keeps its ID in
 * the map. ClearVectorData checks the entry while holding the _vectorData lock and copies it into
 * a pooled ClearVectorDataPackage. It then hands a static action to QueueChange, and that action
 * does the reset later. When it runs, the action compares the vector's RenderState with the value
 * stored at queue time and only resets the fields if they still match. The static shape and group
 * pools declared here are the ones DeleteVector returns shapes and groups to.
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
using Utility.Loops;
using Utility.Metadata.Backing;
using Geospatial.Systems.Classes;

namespace Geospatial.Rendering.Systems.Vector
{
    public partial class VectorManager<VectorCanvas, Shape, ContiguousPolygonCollection, ContiguousMultiPolygonCollection, SegmentShape, ContiguousLineCollection, ContiguousEllipseCollection, TextShape, VectorGroup, TransformSystem> : IVectorManager, IHasMetadata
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
        /// Carries one clear request into the queued action. That action is a static lambda, so it
        /// can read only what it is handed as its model.
        /// </summary>
        public class ClearVectorDataPackage
        {
            public VectorManager<VectorCanvas, Shape, ContiguousPolygonCollection, ContiguousMultiPolygonCollection, SegmentShape, ContiguousLineCollection, ContiguousEllipseCollection, TextShape, VectorGroup, TransformSystem> VectorManager;
            public VectorIDData<Shape, VectorGroup> Data;
            /// <summary>
            /// This is the vector's RenderState at the moment the clear was queued. The queued
            /// action compares it with the live value to find out whether anything changed in
            /// between.
            /// </summary>
            public long CachedRenderState;
            /// <summary>
            /// Only Data is nulled here. VectorManager and CachedRenderState keep their old values
            /// until the next renter overwrites them, as ClearVectorData does with all three.
            /// </summary>
            public void Clear()
            {
                Data = null;
            }

            public ClearVectorDataPackage() { }


            /// <summary>
            /// The pool starts with no preallocated packages (defaultSize 0). ClearVectorData rents
            /// from it, and the queued action returns the package at its end.
            /// </summary>
            public static Utility.Memory.NoHandlePool<ClearVectorDataPackage> Pool = new Utility.Memory.NoHandlePool<ClearVectorDataPackage>(
                () => new ClearVectorDataPackage(),
                defaultSize: 0);
        }


        public void ClearVectorData(VectorID id)
        {

            // A null id is rejected before the lock is taken.
            if (id == null) 
                throw new ArgumentNullException();


            // The lookup, the state checks and the RenderState snapshot all happen under one lock,
            // so they see the same entry in _vectorData.
            lock (_vectorData)
            {
                if (_vectorData.TryGetValue(id, out var vd))
                {


                    // A vector is rejected before any work is queued if it is queued for deletion
                    // or already disposed.
                    if (vd.QueuedForDelete || vd.IsDisposed)
                        throw new InvalidOperationException("Failed to clear vector data because none exists with the given ID.");

                    // The package is rented only after both checks pass, so a rejected call takes
                    // nothing from the pool.
                    var package = ClearVectorDataPackage.Pool.Rent();

                    package.VectorManager = this;
                    package.Data = vd;
                    package.CachedRenderState = vd.RenderState;

                    // The lambda is static and captures nothing, so all of its inputs travel in
                    // package. vd.Group and vd.Type are passed to QueueChange alongside it.
                    QueueChange(
                        static model =>
                        {
                            if (!(model is ClearVectorDataPackage package))
                            {
                                throw new ArgumentException();
                            }

                            var manager = package.VectorManager;
                            var vd = package.Data;

                            // Example: RenderState was 5 when the clear was queued and is 6 when
                            // the action runs, so this throws before any field is reset and the
                            // vector keeps its shapes and symbology.
                            if (vd.RenderState != package.CachedRenderState || vd.IsDisposed)
                                throw new InvalidOperationException("Failed to clear vector data because it has changed after clearing.");

                            // The entry stays in _vectorData under its ID. Only its used-shape
                            // cache, both symbology references and the contents of its group are
                            // reset.
                            vd.CurrentlyUsedShapeCache = null;
                            vd.Symbology = null;
                            vd.QueueSymbology = null;
                            vd.Group.Clear();

                            // The package is returned last, after every read of its fields, so a
                            // new renter cannot overwrite them while this action still uses them.
                            ClearVectorDataPackage.Pool.Return(package);

                        }, package, vd.Group, vd.Type
                    );
                }
                else
                {
                    // An ID with no entry in _vectorData ends the call with an exception, and
                    // nothing is queued or rented.
                    string x = null;
                    x.ArgumentCheckNullOrWhiteSpace(nameof(id));
                    throw new InvalidOperationException($"No vector within the map exists with the vector ID {id}");
                }
            }
        }

        /// <summary>
        /// Carries one delete request into the static action that DeleteVector hands to
        /// ExecuteNodeAsync. Unlike the clear package, it also holds the ID, so the action can
        /// remove the map entry.
        /// </summary>
        public class DeleteVectorDataPackage
        {
            public VectorManager<VectorCanvas, Shape, ContiguousPolygonCollection, ContiguousMultiPolygonCollection, SegmentShape, ContiguousLineCollection, ContiguousEllipseCollection, TextShape, VectorGroup, TransformSystem> VectorManager;
            public VectorIDData<Shape, VectorGroup> Data;
            public VectorID ID;
            /// <summary>
            /// Holds the manager's RenderState at queue time. DeleteVector has just checked that
            /// this value equals the vector's own RenderState.
            /// </summary>
            public long CachedRenderState;

            /// <summary>
            /// Only Data is nulled, as in ClearVectorDataPackage. ID, VectorManager and
            /// CachedRenderState stay until the next renter overwrites them.
            /// </summary>
            public void Clear()
            {
                Data = null;
            }

            public DeleteVectorDataPackage() { }


            public static Utility.Memory.NoHandlePool<DeleteVectorDataPackage> Pool = new Utility.Memory.NoHandlePool<DeleteVectorDataPackage>(
                () => new DeleteVectorDataPackage(),
                defaultSize: 0);
        }



        /// <summary>
        /// Static fields of a generic class exist once per closed type. Each pool here is therefore
        /// shared by every VectorManager built with the same ten type arguments. defaultSize and
        /// MaxResidentAllowed are equal (1000 groups here), and OnEvicted calls Dispose on the
        /// group it is given.
        /// </summary>
        private static Utility.Memory.NoHandlePool<VectorGroup>
            _vectorGroupPool = new Utility.Memory.NoHandlePool<VectorGroup>(() => new VectorGroup(), defaultSize: 1000) { MaxResidentAllowed = 1000, OnEvicted = (vg) => vg.Dispose() };

        /// <summary>
        /// Holds the shapes of Line vectors. DeleteVector calls DisposeInternalResources on each
        /// one before returning it here. The polygon, complex-polygon and ellipse pools below
        /// follow the same pattern with 5000 items each.
        /// </summary>
        private static Utility.Memory.NoHandlePool<ContiguousLineCollection>
            _lineCollectionPool = new Utility.Memory.NoHandlePool<ContiguousLineCollection>(() => new ContiguousLineCollection(), defaultSize: 5000) { MaxResidentAllowed = 5000, OnEvicted = (item) => item.Dispose() };

        private static Utility.Memory.NoHandlePool<ContiguousPolygonCollection>
             _polygonCollectionPool = new Utility.Memory.NoHandlePool<ContiguousPolygonCollection>(() => new ContiguousPolygonCollection(), defaultSize: 5000) { MaxResidentAllowed = 5000, OnEvicted = (item) => item.Dispose() };

        private static Utility.Memory.NoHandlePool<ContiguousMultiPolygonCollection>
             _complexPolygonCollectionPool = new Utility.Memory.NoHandlePool<ContiguousMultiPolygonCollection>(() => new ContiguousMultiPolygonCollection(), defaultSize: 5000) { MaxResidentAllowed = 5000, OnEvicted = (item) => item.Dispose() };

        private static Utility.Memory.NoHandlePool<ContiguousEllipseCollection>
             _ellipseCollectionPool = new Utility.Memory.NoHandlePool<ContiguousEllipseCollection>(() => new ContiguousEllipseCollection(), defaultSize: 5000) { MaxResidentAllowed = 5000, OnEvicted = (item) => item.Dispose() };

        /// <summary>
        /// Holds text shapes, 750 items. DeleteVector returns them with a plain cast and does not
        /// call DisposeInternalResources first.
        /// </summary>
        private static Utility.Memory.NoHandlePool<TextShape>
            _textPool = new Utility.Memory.NoHandlePool<TextShape>(() => new TextShape(), defaultSize: 750) { MaxResidentAllowed = 750, OnEvicted = (item) => item.Dispose() };

        /// <summary>
        /// Holds 10,000 segments. No OnEvicted callback is set, unlike the pools above, and
        /// DeleteVector returns segments without calling DisposeInternalResources.
        /// </summary>
        private static Utility.Memory.NoHandlePool<SegmentShape>
            _segmentPool = new Utility.Memory.NoHandlePool<SegmentShape>(() => new SegmentShape(), defaultSize: 10_000) { MaxResidentAllowed = 10_000 };

    }
}
