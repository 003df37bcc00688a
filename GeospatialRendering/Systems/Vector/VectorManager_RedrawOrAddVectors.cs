/*
 * Declares the pooled package that carries a redraw or add request for one vector into a static
 * action. Besides the manager, the entry and a render-state snapshot, it holds two delegates and
 * their typed models. One delegate yields a shape count from an int, an Extent and an L model. The
 * other fills a Memory<Shape> window using an int, a K model and a transform. Passing the models
 * in the package lets the delegates read state without capturing it.
 */
using System;
using Geospatial.Rasters.Convolution;
using Utility.PushPull.Extensions;
using System.Buffers;
using Geospatial.Systems.Shapes;
using Utility.Loops;
using Utility.VisualElements;
using Geospatial;
using Geospatial.Rendering;
using LabelDefinition = Geospatial.Rendering.Systems.LabelDefinition;
using GeospatialPoint = Geospatial.Vectors.Point;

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
        /// K is the model type handed to UpdateShapeFunc and L the one handed to
        /// GetNumberOfRequiredShapes. Each closed RedrawVectorDataPackage&lt;K, L&gt; gets its own
        /// static Pool.
        /// </summary>
        public class RedrawVectorDataPackage<K, L>
        {
            public VectorManager<VectorCanvas, Shape, ContiguousPolygonCollection, ContiguousMultiPolygonCollection, SegmentShape, ContiguousLineCollection, ContiguousEllipseCollection, TextShape, VectorGroup, TransformSystem> VectorManager;
            public VectorIDData<Shape, VectorGroup> Data;
            public long CachedRenderState;
            public int TotalVectors;
            /// <summary>
            /// Takes an int, an Extent and the L model, and returns an int shape count.
            /// </summary>
            public Func<int, Geospatial.Vectors.Extent, L, int> GetNumberOfRequiredShapes;
            public Func<Shape> InitializeShapeFunc;
            public L GetNumbRequiredShapesModel;
            /// <summary>
            /// Receives a Memory&lt;Shape&gt; window, an int, the K model from UpdateShapeModel and
            /// the Transform stored in this package.
            /// </summary>
            public Action<Memory<Shape>, int, K, Matrix3x3D> UpdateShapeFunc;
            public K UpdateShapeModel;
            public Matrix3x3D Transform;

            /// <summary>
            /// Resets the entry, both delegates and both models, so an idle pooled package holds no
            /// references to them. TotalVectors, CachedRenderState, Transform and VectorManager
            /// keep their values until overwritten.
            /// </summary>
            public void Clear()
            {
                Data = null;
                GetNumberOfRequiredShapes = null;
                InitializeShapeFunc = null;
                GetNumbRequiredShapesModel = default;
                UpdateShapeFunc = null;
                UpdateShapeModel = default;
            }
            
            public RedrawVectorDataPackage() { }

            
            /// <summary>
            /// Starts empty (defaultSize 0), and there is one pool per pair of type arguments.
            /// </summary>
            public static Utility.Memory.NoHandlePool<RedrawVectorDataPackage<K, L>> Pool = new Utility.Memory.NoHandlePool<RedrawVectorDataPackage<K, L>>(
                () => new RedrawVectorDataPackage<K, L>(),
                defaultSize: 0);
        }
    }
}
