using System;
using System.Collections.Generic;
using System.Numerics;
using Utility.Mathematics;
using Geospatial;
using Geospatial.DataStructures;
using Utility.Extensions;

namespace Geospatial.Vectors.MeshTopology
{
    /// <summary>
    /// Loss for a proposed node position. Ties to unconstrained neighbours that cross the node's
    /// constraint line are penalised, most at the middle of a tie. An optional log-length scale
    /// term is added.
    /// </summary>
    public class MinimizeConstraintIntersections : OptimizeNodeMetric
    {
	    protected int nIdxCached = -1;
	    private Polyline constraintCached;
	    private List<int> queryNeighborsCached;

	    private ConceptualMesh cmesh;
	    
	    private double lengthScaleCached = -1.0;

	    public double scaleLossFactor = 0;
	    
	    public MinimizeConstraintIntersections(SlidingMesh mesh, ConceptualMesh cmesh, IList<int> nodes = null) : base(mesh, nodes)
	    {
		    this.cmesh = cmesh;
	    }

        protected override IList<int> DefaultNodes()
        {
	        return HeuristicNodes();
        }

        /// <summary>
        /// Returns both end nodes of every mesh face that crosses an arc, nearer-to-crossing first.
        /// A node on several such faces appears several times.
        /// </summary>
        public List<int> HeuristicNodes()
        {
	        var intersector = new MeshIntersectionChecker(mesh);

	        var expandedNodes = new List<int>();
	        
	        // Push nodes to convergence with the conceptual mesh
	        intersector.CheckAgainstArcs(cmesh, out var intersections);
	        foreach (var intx in intersections)
	        {
		        int nIdx0 = mesh.FaceNodes[intx.faceA][0];
		        int nIdx1 = mesh.FaceNodes[intx.faceA][1];

		        if (!intx.point.IsNull())
		        {
			        double d0 = mesh.NodePoints[nIdx0].DistanceTo(intx.point);
			        double d1 = mesh.NodePoints[nIdx1].DistanceTo(intx.point);
			        if (d0 < d1)
			        {
				        expandedNodes.Add(nIdx0);
				        expandedNodes.Add(nIdx1);
			        }
			        else
			        {
				        expandedNodes.Add(nIdx1);
				        expandedNodes.Add(nIdx0);
			        }
		        }
		        else
		        {
			        expandedNodes.Add(nIdx1);
			        expandedNodes.Add(nIdx0);
		        }
	        }

	        return expandedNodes;
        }
        
        public override double NodeLoss(int nIdx, PointOnPolyline pop)
        {
	        return NodeLoss(nIdx, pop.Point);
        }

        public override double NodeLoss(int nIdx, Point point)
        {
	        // We want to minimize non-constraint intersections (mesh crossings constraints is fine, 
	        //	since the node is meant to be along the constraint)

	        // Note that the norm we're trying to minimize here is slightly wrong, because:
	        // 
	        // ✗  If any node is moved under this loss function, the value of the loss function
	        //  for any other node potentially changes (it gets more complicated when referring to
	        //  neighbors when we move a node, they need to be updated too).
	        //
	        // ✗  The total norm (barring numeric issues, I believe) is zero when we no there aren't any
	        //  intersections. But otherwise, I haven't figured out a way to readjust 'b' in Ax+b=0
	        //  to compensate. The end result is not a local minimum because there are more
	        //  valid directions that the point can still go and it still be valid solution

	        CacheNode(nIdx);

	        double loss = 0;

	        if (scaleLossFactor > 0)
	        {
		        loss += scaleLossFactor * ScaleLoss(nIdx, point);
	        }

	        // With no constraint of its own or on a neighbour, nothing can be crossed, so only the
	        // scale term applies.
	        if (constraintCached == null || constraintCached.Count == 0)
		        return loss;

	        // Retrieve other points for the same face BESIDES our own
	        foreach (var idx in queryNeighborsCached)
	        {
		        // Create segment (dangling tie) between new desired position and neighbor node
		        var proposedLine = new Segment(point, mesh.NodePoints[idx]);

		        // Count intersections between arc and tie. Penalize more centrly (higher) intersections
		        //	than those on boundaries (lower)
		        foreach (var intx in constraintCached.GetAllIntersections(proposedLine))
		        {
			        var trueX = intx;
			        
			        // 1 => Midpoints should be penalized the most
			        // 0 => We penalize intersections on either edge of the face
			        // Eg if we are closer to the intersection, the weighting is lower and
			        //		the loss is lower
			        
			        var fraction = trueX.BIntersection.Fraction;
			        double crossLen = proposedLine.Length;

			        // Zero at either end of the tie and 0.25 at its middle. For example, a 10 m
			        // tie crossed at 0.5 adds 25, and at 0.1 adds 9, each over the squared length scale.
			        double crossingBias = fraction * (1 - fraction);
			        
			        
			        loss += crossingBias * crossLen*crossLen / (lengthScaleCached * lengthScaleCached);
		        }
	        }

	        return loss;
        }

        /// <summary>
        /// Squared log of actual length over target length, summed over faces. Doubling and halving
        /// a length cost the same, (ln 2)² ≈ 0.48. All lengths on target gives 0.
        /// </summary>
        private double ScaleLoss(int nIdx, Point point)
        {
	        double loss = 0;
	        
	        foreach (var hedge in mesh.NodeToHalfEdges(nIdx))
	        {
		        // Distance between proposed point and the neighbor
		        double actualLength = mesh.NodePoints[mesh.HalfEdgeNodeForward(hedge)].DistanceTo(point);
		        double targetLength = mesh.FaceTargetLength[hedge.fIdx];

		        double logLength = Math.Log(actualLength / targetLength);
		        loss += logLength*logLength;
	        }

	        return loss;
        }

        // NOTE
        // If you need to reuse this function, lock the cache variables 
        protected void CacheNode(int nIdx)
        {
	        if (nIdxCached == nIdx)
		        return;
	        
	        // Cache neighbors, and get some avg lengths as needed for  
	        constraintCached = Polyline.NullPolyline();
	        var constraint = mesh.NodeConstraints[nIdx];

	        if ((int)constraint >= 0)
	        {
		        constraintCached =  mesh.constraints[(int)constraint].polyline;
	        }
	        
	        lengthScaleCached = 0;
	        int count = 0;
	        
	        queryNeighborsCached = new List<int>();
	        foreach (var fwdHedge in mesh.NodeToHalfEdges(nIdx))
	        {
		        if (mesh.FaceConstraints[fwdHedge.fIdx] < 0)
		        {
			        int otherNIdx = mesh.HalfEdgeNodeForward(fwdHedge);

			        queryNeighborsCached.Add(otherNIdx);
			        lengthScaleCached += mesh.FaceSegment(fwdHedge.fIdx).Length;

			        // Only the first constrained neighbour is adopted. Once constraint is
			        // non-negative this test fails, so later neighbours cannot switch it.
			        if (constraint < 0 && mesh.NodeConstraints[otherNIdx] >= 0) // are we sticking to a bank?
			        {
				        // It is possible for a node to have neighbors on two constraintCached segments
				        // i.e. if one end of a channel was on a forest boundary and the other on a shoreline.
				        // If there's a discrepancy we want to keep our original constraintCached consistent.
				        constraint = mesh.NodeConstraints[otherNIdx];
				        constraintCached = mesh.constraints[(int)constraint].polyline;
			        }
			        count++;
		        }

	        }

	        // With no unconstrained faces the neighbour list is empty and the scale stays 0.
	        if (count > 0)
	        {
		        // Only interested in short term faces for length scale
		        lengthScaleCached /= count;
	        }

        }

    }
    
    /// <summary>
    /// For a node sliding on its constraint, penalises the area cut off between the constraint line
    /// and the straight chord to each neighbour on the same constraint.
    /// </summary>
    public class MinimizeBoundaryArea : OptimizeNodeMetric
    {
	    protected int nIdxCached = -1;
	    private Polyline constraintCached;
	    private List<int> queryNeighborsCached;

	    private ConceptualMesh cmesh;
	    
	    public double scaleLossFactor = 0;
	    
	    public readonly double epsLength = 1e-10;
	    
	    public MinimizeBoundaryArea(SlidingMesh mesh, ConceptualMesh cmesh, IList<int> nodes = null) : base(mesh, nodes)
	    {
		    this.cmesh = cmesh;
	    }

        protected override IList<int> DefaultNodes()
        {
	        return mesh.SlideNodes();
        }

        public override double NodeLoss(int nIdx, Point p)
        {
	        CacheNode(nIdx);
	        // Projects onto the node's constraint first, so both overloads score the same
	        // position.
	        return NodeLoss(nIdx, constraintCached.NearestPointOnPolyline(p));
        }

        public override double NodeLoss(int nIdx, PointOnPolyline pop)
        {
	        // Minimize the enclosed area in the neighboring constraint terms

	        CacheNode(nIdx);

	        double loss = 0;

	        // Retrieve other points for the same face BESIDES our own
	        foreach (var idx in queryNeighborsCached)
	        {
		        // Create segment (dangling tie) between new desired position and neighbor node
		        PointOnPolyline popCompare;

		        // Neighbours on the same constraint use their stored position on it; others are
		        // projected onto it.
		        if (mesh.NodeConstraints[idx] == mesh.NodeConstraints[nIdx])
		        {
			        popCompare = mesh.NodePointOnConstraint[idx];
		        }
		        else
		        {
			        popCompare = constraintCached.NearestPointOnPolyline(mesh.NodePoints[idx]);
		        }

		        // Points on the same segment join by a straight piece of the line, which encloses
		        // no area.
		        if (popCompare.SegmentIndex != pop.SegmentIndex)
		        {
			        Polyline subsection;
			        // Subsection takes its earlier point first.
			        if (popCompare.SegmentIndex < pop.SegmentIndex)
				        subsection = constraintCached.Subsection(popCompare, pop);
			        else
				        subsection = constraintCached.Subsection(pop, popCompare);

			        Polygon closedPoly = new Polygon(subsection.Points);
			        double area = Math.Abs(closedPoly.Area);
			        // The chord is floored at epsLength so coincident points do not divide by
			        // zero. For example, 2 m² over a 4 m chord gives 0.125, independent of units.
			        var distance = Math.Max(epsLength, popCompare.Point.DistanceTo(pop.Point));
			        loss += area / (distance * distance);
		        }
	        }

	        if (scaleLossFactor > 0)
	        {
		        loss += scaleLossFactor * ScaleLoss(nIdx, pop.Point);
	        }
	        

	        return loss;
        }

        private double ScaleLoss(int nIdx, Point point)
        {
	        double loss = 0;
	        
	        foreach (var hedge in mesh.NodeToHalfEdges(nIdx))
	        {
		        // Distance between proposed point and the neighbor
		        double actualLength = mesh.NodePoints[mesh.HalfEdgeNodeForward(hedge)].DistanceTo(point);
		        double targetLength = mesh.FaceTargetLength[hedge.fIdx];

		        double logLength = Math.Log(actualLength / targetLength);
		        loss += logLength*logLength;
	        }

	        return loss;
        }

        // NOTE
        // If you need to reuse this function, lock the cache variables 
        protected void CacheNode(int nIdx)
        {
	        if (nIdxCached == nIdx)
		        return;
	        
	        // Cache neighbors, and get some avg lengths as needed for  
	        var constraint = mesh.NodeConstraints[nIdx];
	        // Expects nIdx to lie on a constraint.
	        constraintCached = mesh.constraints[(int)constraint].polyline;
	        
	        queryNeighborsCached = new List<int>();
	        foreach (var fwdHedge in mesh.NodeToHalfEdges(nIdx))
	        {
		        // Keeps only neighbours reached along faces of the same constraint, that is along
		        // the line itself.
		        if (mesh.FaceConstraints[fwdHedge.fIdx] == constraint)
		        {
			        queryNeighborsCached.Add(mesh.HalfEdgeNodeForward(fwdHedge));
		        }
	        }
        }

    }
}
