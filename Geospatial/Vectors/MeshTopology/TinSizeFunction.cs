using Geospatial.Rasters;
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.Extensions;
namespace Geospatial.Vectors.MeshTopology
{
    /// <summary>
    /// This class converts a <see cref="Utility.GIS.SizeMesh"/> from singular mesh into an effective <see cref="Tin"/>
    /// that supports smooth queries of size given a point via <see cref="Query(Point, bool)"/>.
    /// </summary>
    public class TinSizeFunction : ISizeFunction
    {
        private Tin _tin;

        /// <summary>
        /// Last triangle hit by a query, used as the search start for the next one.
        /// </summary>
        private int _tri;

        public Func<Point, SizeParams> sizeParamFunction;

        /// <summary>
        /// False unless a constructor sets it; it selects between the diffusion and telescoping
        /// paths in FillSizes.
        /// </summary>
        private bool useDiffusion;

        public Tin Tin { get { return _tin; } }

        /// <summary>
        /// Instantiate
        /// </summary>
        /// <param name="mesh">Mesh whose nodes have the <see cref="SizeParams"/>.</param>
        public TinSizeFunction(SizeMesh mesh, double fillBias = 0)
        {
            useDiffusion = true;
            _tin = mesh.ComputeTin(fillBias, double.NaN);
            FillSizes();
        }

        public enum NodeState
        {
            /// <summary>
            /// The value was determined by a neighbor or some initialization.  This signals
            /// that it can be updated during the course of the traversal.
            /// </summary>
            FREE = 0,

            /// <summary>
            /// This value was set by the initial parameterization of the <see cref="TinSizeFunction"/>
            /// and is immutable.
            /// </summary>
            FIXED = 1
        }

        /// <summary>
        /// Instantiate.
        /// </summary>
        /// <param name="tin">Tin whose nodes have <see cref="SizeParams"/> and whose values are not <see cref="double.NaN"/>.
        /// These nodes are considered constrained (fixed), and will not be replaced by the telescoping value.</param>
        public TinSizeFunction(Tin tin, double telescopeRate = 0.1, NodeState[] nodeState = null)
        {
            // A zero rate selects diffusion; otherwise every point reports this rate with a NaN
            // size.
            if(telescopeRate == 0)
            {
                useDiffusion = true;
            }
            else
            {
                sizeParamFunction = (point) =>
                {
                    return new SizeParams(double.NaN, telescopeRate);
                };
            }
            _tin = tin;
            FillSizes(nodeState);
        }

        public TinSizeFunction(Tin tin, Func<Point, SizeParams> PointToSizeParams, NodeState[] nodeState = null)
        {
            this.sizeParamFunction = PointToSizeParams;
            _tin = tin;
            FillSizes(nodeState);
        }

        public void FillSizes(NodeState[] nodeState = null)
        {
            SizeParams DefaultSizeParams(Point p)
            {
                return new SizeParams(1e10, 0.1);
            }
            int n = 0;
            if (!useDiffusion)
            {
                // The +1 pass gives each node the smallest z + rate·distance over its sources; the
                // −1 pass gives the largest z − rate·distance.
                double[] eMin = FillByTelescoping(_tin, +1, nodeState, sizeParamFunction, out var distMin);
                double[] eMax = FillByTelescoping(_tin, -1, nodeState, sizeParamFunction, out var distMax, false);
                // M must be tracked before it is written below.
                if (!_tin.HasM)
                {
                    _tin.TrackM();
                }
                for (n = 0; n < _tin.Count; n++)
                {
                    // When eMin < eMax the two envelopes cross. Free nodes then take one blended
                    // value, while fixed nodes keep both.
                    if(eMin[n] < eMax[n])
                    {
                        if(nodeState == null || n >= nodeState.Length || nodeState[n] == NodeState.FREE) {
                            // Guard against scenarios where user applied a single value but works as expected:
                            // Allow unrestricted domains to all shrink progressively, but don't allow it to force it toward the 
                            // max function when it's at the apex.                    
                            double sum = distMin[n] + distMax[n];
                            // Weights by path distance. distMin 3 and distMax 1 give betw 0.25, so
                            // the result is 0.25·eMin + 0.75·eMax, nearer the envelope whose
                            // source is closer. Both distances zero give an even split.
                            double betw = sum == 0 ? 0.5 : distMax[n] / sum;
                            eMin[n] = betw * eMin[n] + (1 - betw) * eMax[n];
                            eMax[n] = eMin[n];
                        }
                    }
                    _tin.Z[n] = eMin[n];
                    _tin.M[n] = eMax[n];
                }
                return;
            }
            FillByDiffusion(_tin);
            // With nodeState null, every node left finite by diffusion counts as fixed here.
            double[] zTelescoped = FillByTelescoping(_tin, 1, nodeState, DefaultSizeParams, out double[] _);
            for (n = 0; n < _tin.Count; n++)
            {
                _tin.Z[n] = zTelescoped[n];
            }
        }

        private static void FillByDiffusion(Tin tin)
        {
            TinLaplacian laplacian = new(tin);
            double[] zDiffused = tin.Z.ToArray();
            laplacian.SolveLaplacian(zDiffused, null);
            for (int n = 0; n < tin.Count; n++)
            {
                tin.Z[n] = zDiffused[n];
            }

        }

        /// <summary>
        /// Dijkstra-style propagation from fixed nodes along tin edges. Each step changes the value
        /// by sign × rate × edge length, and a node keeps the smallest value for +1 or the largest
        /// for −1. pathDistance receives the edge length summed along the winning path.
        /// </summary>
        private static double[] FillByTelescoping(
            Tin tin,
            double sign,
            NodeState[] nodeState,
            Func<Point, SizeParams> PointToSizeParams,
            out double[] pathDistance,
            bool boundByFree = true
            )
        {
            // Works on a copy; tin.Z is only read.
            double[] newZ = tin.Z.ToArray();
            int tri = 0;
            HashSet<int> visited = new();
            PriorityQueue<int, double> priorityQueue = new();
            double[] distances = new double[newZ.Length];

            // With a state array, its entries decide and indices beyond it are free. Without one,
            // a finite Z marks a node fixed.
            NodeState GetNodeState(int i)
            {
                if (nodeState != null)
                {
                    if (i < nodeState.Length)
                    {
                        return nodeState[i];
                    }
                }
                else if (double.IsFinite(tin.Z[i]))
                {
                    return NodeState.FIXED;
                }
                return NodeState.FREE;
            }

            void Visit(int i)
            {
                // The first eight nodes never propagate to their neighbours.
                if (i < 8)
                {
                    // Damn bounding box!
                    return;
                }
                Point aPoint = tin.Points[i];
                tin.FindTriangleContainingPoint(aPoint, ref tri);
                foreach (var (j, bnd) in tin.PointsAroundPointCCW(i, tri))
                {
                    // Skips visited and fixed neighbours, and neighbours flagged bnd unless they
                    // are among the first eight nodes.
                    if (visited.Contains(j) || GetNodeState(j) == NodeState.FIXED || (j >= 8 && bnd))
                    {
                        continue;
                    }
                    // The rate is the smaller finite stretchRate sampled at the centroids of the
                    // triangles on either side of the edge, or 0.1 when neither gives one.
                    double gradient = double.MaxValue;
                    var edge = tin.FindEdge(i, j, ref tri);
                    if (edge.ATriangleIndex >= 0)
                    {
                        var stretchPt = tin.Triangles[edge.ATriangleIndex].Centroid();
                        var stretch = PointToSizeParams(stretchPt);
                        if (double.IsFinite(stretch.stretchRate))
                        {
                            gradient = stretch.stretchRate;
                        }
                    }
                    if (edge.BTriangleIndex >= 0)
                    {
                        var stretchPt = tin.Triangles[edge.BTriangleIndex].Centroid();
                        var stretch = PointToSizeParams(stretchPt);
                        if (double.IsFinite(stretch.stretchRate))
                        {
                            gradient = Math.Min(gradient, stretch.stretchRate);
                        }
                    }
                    if (gradient == double.MaxValue)
                    {
                        gradient = 0.1;
                    }
                    double zProp = sign * gradient;
                    double distCur = tin.Points[j].DistanceTo(aPoint);
                    // e grows away
                    double tSubZ = newZ[i] + zProp * distCur;
                    // A NaN target is always taken; otherwise only a strictly better value
                    // replaces it, and the node is queued again.
                    if (double.IsNaN(newZ[j]) || sign * tSubZ < sign * newZ[j])
                    {
                        newZ[j] = tSubZ;
                        distances[j] = distances[i] + distCur;
                        // Priority is sign × value, so the +1 pass dequeues the smallest values
                        // first and the −1 pass the largest first.
                        priorityQueue.Enqueue(j, sign * newZ[j]);
                    }
                }
            }
            // This is the same array as distances, so the caller sees the distances written below.
            pathDistance = distances;
            for (int i = 0; i < tin.Count; i++)
            {
                distances[i] = 0;
            }
            // Count all fixed nodes, which will start the propagation
            if (nodeState != null && !boundByFree)
            {
                // For the −1 pass with a state array, free nodes are cleared so that only fixed
                // nodes seed it.
                for (int n = 0; n < tin.Count; n++)
                {
                    if (GetNodeState(n) != NodeState.FIXED)
                    {
                        newZ[n] = double.NaN;
                    }
                }
            }
            // Fixed nodes are expanded at once. Free nodes with finite values enter the queue as
            // seeds at their own value.
            for (int v = 0; v < tin.Count; v++)
            {
                if (GetNodeState(v) == NodeState.FIXED)
                {
                    visited.Add(v);
                    Visit(v);
                }
                else if (double.IsFinite(newZ[v]))
                {
                    priorityQueue.Enqueue(v, sign * newZ[v]);
                }
            }
            while (priorityQueue.TryDequeue(out int a, out double b))
            {
                // Stale entry: the node improved after this entry was queued, and the newer entry
                // handles it.
                if (b > sign * newZ[a])
                {
                    continue; // Already visited
                }
                visited.Add(a);
                Visit(a);
            }
            // Assure all unassigned have max set
            double infVal = sign > 0 ? 1e+8 : 0;
            // Nodes never reached get 1e8 in the +1 pass and 0 in the −1 pass.
            for (int i = 0; i < tin.Count; i++)
            {
                if (double.IsNaN(newZ[i]))
                {
                    newZ[i] = infVal;
                }
            }
            return newZ;
        }


        /// <summary>
        /// Computes the size at the given point.
        /// </summary>
        /// <param name="point">The point from either this size mesh or one of a descendent that isn't nested.</param>
        /// <param name="checkInside">When true returns an endorsed value or -9999 if the triangle is exterior.</param>
        /// <returns>The size or -9999 if the no triangle is found that contains the given point.</returns>
        public double Query(Point point, bool checkInside = false)
        {
            return Query(point, checkInside, false);
        }

        private double noDataValue = -9999;

        /// <summary>
        /// Computes the size at the given point.
        /// </summary>
        /// <param name="point">The point from either this size mesh or one of a descendent that isn't nested.</param>
        /// <param name="checkInside">When true returns an endorsed value or -9999 if the triangle is exterior.</param>
        /// <returns>The size or -9999 if the no triangle is found that contains the given point.</returns>
        public double Query(Point point, bool checkInside, bool minimum)
        {
            // A miss leaves the hint unchanged; a hit becomes the start for the next query.
            int t0 = _tri;
            _tin.FindTriangleContainingPoint(point, ref t0);
            if (t0 == -1)
            {
                return noDataValue;
            }
            else
            {
                _tri = t0;
            }
            if (checkInside)
            {
                if (_tin.TriangleDefinition[t0].IsDeleted)
                {
                    return noDataValue;
                }
            }
            double z;
            // Interpolates Z, or M when minimum is true, linearly over the containing triangle.
            if (!minimum)
            {
                _tin.Triangle3D[t0].ComputeZ(point, out z);
            }
            else
            {
                _tin.Triangle4D[t0].ComputeM(point, out z);
            }
            return z;
        }

        /// <summary>
        /// Computes the size at the given point.
        /// </summary>
        /// <param name="point">The point from either this size mesh or one of a descendent that isn't nested.</param>
        /// <param name="checkInside">When true returns an endorsed value or -9999 if the triangle is exterior.</param>
        public void QueryStretched(Point point, bool checkInside, out double maximum, out double minimum)
        {
            int t0 = _tri;
            _tin.FindTriangleContainingPoint(point, ref t0);
            // Both outputs stay at -9999 on a miss, or on an exterior triangle when checkInside is
            // set.
            maximum = minimum = noDataValue;
            if (t0 == -1)
            {
                return;
            }
            _tri = t0;
            if (checkInside)
            {
                if (_tin.TriangleDefinition[t0].IsDeleted)
                {
                    return;
                }
            }
            Triangle4D tri = _tin.Triangle4D[t0];
            // maximum comes from Z and minimum from M.
            tri.ComputeZ(point, out maximum);
            tri.ComputeM(point, out minimum);
        }

        /// <summary>
        /// Exports a raster slightly larger than the <see cref="Tin"/> extents, with the values interpolated
        /// with the <see cref="TriangleExtensions.Interpolate{TValue}(Triangle, TValue, TValue, TValue, BarycentricWeights)"/>
        /// given the better of any two adjacent triangles that contain the point.
        /// </summary>
        /// <param name="pixCount">The approximate number of pixels over the tin extents.</param>
        /// <param name="omitDeleted">When true, deleted triangles are not rasterized.</param>
        public Geospatial.Rasters.RasterData<float> Rasterize(double pixCount = 500_000, bool omitDeleted = true)
        {
            // The grid covers the extent padded by 0.1 × its width. The cell size spreads about
            // pixCount cells over the unpadded extent: an area of 1,000,000 with 500,000 pixels
            // gives cells of √2 ≈ 1.414.
            Geospatial.Rasters.RasterDefinition def = new(_tin.Extent.Extend(0.1 * _tin.Extent.Width), Math.Sqrt(_tin.Extent.Area / pixCount));
            float[] pix = new float[def.CellCount];
            // Pixels that no triangle covers stay NaN.
            pix.Fill(float.NaN);
            float[] zs = _tin.Z.Select(z => (float)z).ToArray();
            Rasterize(def, zs, pix, omitDeleted);
            return new RasterData<float>(def, pix);
        }

        public void Rasterize(RasterDefinition raster, float[] zValues, float[] outBuffer, bool omitDeleted = true)
        {
            if (zValues == null) { throw new ArgumentNullException(nameof(zValues)); }
            if (outBuffer == null) { throw new ArgumentNullException(nameof(outBuffer)); }
            // Requires one value per tin point and one entry per raster cell; any other length
            // throws.
            if (zValues.Length != _tin.PointCount) { throw new Utility.BufferSizeException(nameof(zValues), _tin.PointCount); }
            if (outBuffer.Length != raster.CellCount) { throw new Utility.BufferSizeException(nameof(outBuffer), raster.CellCount); }
            Extent myAllExtents = _tin.Extent;
            Extent rasterExtent = raster.Extent;
            // With no overlap, outBuffer is left untouched.
            if (!myAllExtents.Overlaps(rasterExtent))
            {
                return;
            }
            var index = _tin.TriangleSpatialIndex;
            List<int> interferes = index.GetElements(raster.Extent, true);
            for (int toe = 0; toe < interferes.Count; toe++)
            {
                int t = interferes[toe];
                var tri = _tin.Triangles[t];
                var triDef = _tin.TriangleDefinition[t];
                if (omitDeleted && triDef.IsDeleted)
                {
                    continue;
                }
                // A pixel covered by more than one triangle takes the value from the last triangle
                // processed.
                tri.Rasterize(raster, (px, wts) =>
                {
                    outBuffer[px] = wts.Interpolate(zValues[triDef.p0], zValues[triDef.p1], zValues[triDef.p2]);
                });
            }
        }
    }
}
