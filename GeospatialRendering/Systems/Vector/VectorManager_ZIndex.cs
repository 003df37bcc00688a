/*
 * Declares the pooled package that carries a z-index change for one vector into a static action.
 * It holds the manager, the target entry and the requested ZIndex value.
 */
using Utility.PushPull.Extensions;
using Geospatial.Systems.Shapes;
using System;
using Utility.StateManagement.Mutation;
using System.Collections.Concurrent;
using Utility.Loops;
using Utility.VisualElements;
using Utility.DataStructures;
using Utility.Concurrency;
using System.Threading.Tasks.Dataflow;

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
        /// Holds the manager, one VectorIDData and the int ZIndex to apply. It keeps no
        /// render-state snapshot.
        /// </summary>
        public class SetVectorZIndexDataPackage
        {
            public VectorManager<VectorCanvas, Shape, ContiguousPolygonCollection, ContiguousMultiPolygonCollection, SegmentShape, ContiguousLineCollection, ContiguousEllipseCollection, TextShape, VectorGroup, TransformSystem> VectorManager;
            public VectorIDData<Shape, VectorGroup> Data;
            public int ZIndex;
            /// <summary>
            /// Only Data is nulled. ZIndex and VectorManager keep their values until the next
            /// renter sets them.
            /// </summary>
            public void Clear()
            {
                Data = null;
            }

            public SetVectorZIndexDataPackage() { }


            /// <summary>
            /// The pool is static with defaultSize 0, so packages are created on demand and reused
            /// after they are returned.
            /// </summary>
            public static Utility.Memory.NoHandlePool<SetVectorZIndexDataPackage> Pool = new Utility.Memory.NoHandlePool<SetVectorZIndexDataPackage>(
                () => new SetVectorZIndexDataPackage(),
                defaultSize: 0);
        }
    }
}
