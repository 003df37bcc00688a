/*
 * Draws the faces of one or more meshes as one-cell lines in the pen colour. Each mesh gets its
 * own face spatial index, built on first use and kept in a per-mesh slot array behind one lock.
 * Because of that index, rendering only visits faces whose index entries meet the view. Painted
 * cells collect in the integer scratch buffer, which is splatted only if anything was drawn.
 */
using System.Collections.Generic;
using System.Linq;
using Geospatial.DataStructures;
using Geospatial.Vectors;
using Utility;
using Utility.Extensions;
using Utility.Memory;
using DistinctSpatialIndex = Geospatial.DataStructures.SpatialIndex<int>;

namespace Geospatial.Rendering.Layers
{
    public class MeshRenderLayer : RenderLayer, IVectorRenderLayer
    {
        public override Extent ValidExtent { get; }
        public VectorSymbology VectorSymbology { get; set; } = VectorSymbology.DefaultSymbology();

        private readonly List<Mesh> _meshes;
        private readonly object _spIdxLock = new object();
        /// <summary>
        /// One slot per mesh, in the same order as _meshes; a slot stays null until
        /// EnsureGetFaceSpatialIndex fills it.
        /// </summary>
        private DistinctSpatialIndex[] _meshFaceSpIdx;

        public MeshRenderLayer(IEnumerable<Mesh> meshes)
        {
            _meshes = meshes.ToList();
            _meshFaceSpIdx = new DistinctSpatialIndex[_meshes.Count];
            // Computed once here from the mesh extents; it decides whether a request is rendered
            // at all.
            ValidExtent = Extent.Union(_meshes.Select(m => m.Extent));
        }

        protected override bool RenderInternal(PlotRequest request)
        {
            if (!ValidExtent.Overlaps(request.RasterQuery.Extent))
                return false;

            using var bufferHandle = request.IntegerScratchSpace.Acquire();
            var clr = VectorSymbology.PenColor.ToARGB();
            var arr = bufferHandle.Buffer;

            var anyPaint = false;
            for (var mIdx = 0; mIdx < _meshes.Count; mIdx++)
            {
                var m = _meshes[mIdx];
                var spIdx = EnsureGetFaceSpatialIndex(mIdx);
                foreach (var fIdx in spIdx.GetElements(request.RasterQuery.Extent,  true))
                {
                    // A face without internal points is drawn as the one segment FaceSegment
                    // gives; otherwise each segment FaceSegments returns is drawn.
                    if (m.Faces[fIdx].InternalPoints.IsNullOrEmpty())
                    {
                        var seg = m.FaceSegment(fIdx);
                        seg.Rasterize(request.RasterQuery, idx =>
                        {
                            anyPaint = true;
                            arr[idx] = clr;
                        });
                    }
                    else
                    {
                        var segs = m.FaceSegments(fIdx);
                        foreach (var seg in segs)
                        {
                            seg.Rasterize(request.RasterQuery, idx =>
                            {
                                anyPaint = true;
                                arr[idx] = clr;
                            });
                        }
                    }
                }
            }

            if (anyPaint)
            {
                request.Splat(bufferHandle.Buffer);
                return true;
            }

            return false;
        }

        public DistinctSpatialIndex EnsureGetFaceSpatialIndex(int mIdx)
        {
            // Passes the slot array, the mesh position, the shared lock and a factory that
            // computes that mesh's face index to AllocateOnce, so slot mIdx holds the index of
            // mesh mIdx.
            return LazyThreadsafe<DistinctSpatialIndex>.AllocateOnce(_meshFaceSpIdx, mIdx, _spIdxLock, () => _meshes[mIdx].ComputeFaceSpatialIndex());
        }
    }

}
