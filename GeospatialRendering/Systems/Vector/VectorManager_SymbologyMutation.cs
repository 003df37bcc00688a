/*
 * Declares the pooled package that carries a symbology update into a static action. It holds only
 * the manager and the target vector's entry. Unlike the clear and delete packages, it keeps no
 * render-state snapshot.
 */
using Utility.PushPull.Extensions;
using System;
using System.Numerics;
using Geospatial.Systems.Shapes;
using Utility.Loops;
using Utility.VisualElements;
using Geospatial.Rasters.Convolution;
using Utility.Concurrency;
using Utility.Metadata;
using GeospatialPoint = Geospatial.Vectors.Point;
using LabelDefinition = Geospatial.Rendering.Systems.LabelDefinition;
using Utility.Memory;
using Geospatial.Rendering.Systems.Vector;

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
        /// Holds the manager and one VectorIDData. The receiving action must read everything it
        /// needs from these two fields.
        /// </summary>
        public class UpdateSymbologyDataPackage
        {
            public VectorManager<VectorCanvas, Shape, ContiguousPolygonCollection, ContiguousMultiPolygonCollection, SegmentShape, ContiguousLineCollection, ContiguousEllipseCollection, TextShape, VectorGroup, TransformSystem> VectorManager;
            public VectorIDData<Shape, VectorGroup> Data;
            /// <summary>
            /// Only Data is nulled, so VectorManager remains until the next renter overwrites it.
            /// </summary>
            public void Clear()
            {
                Data = null;
            }

            public UpdateSymbologyDataPackage() { }

            
            /// <summary>
            /// The pool is static with defaultSize 0, so packages are created on demand and reused
            /// after they are returned.
            /// </summary>
            public static Utility.Memory.NoHandlePool<UpdateSymbologyDataPackage> Pool = new Utility.Memory.NoHandlePool<UpdateSymbologyDataPackage>(
                () => new UpdateSymbologyDataPackage(),
                defaultSize: 0);
        }
    }
}
