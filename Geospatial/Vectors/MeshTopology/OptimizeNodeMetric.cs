using System;
using System.Collections;
using System.Collections.Generic;

using Utility.Progress;

using Geospatial.Vectors;

namespace Geospatial.Vectors.MeshTopology
{



	/// <summary>
	/// Abstract class for optimizing meshes by moving nodes
	/// </summary>
	public abstract class OptimizeNodeMetric : MeshOptimizer
	{

		/// <summary>
		/// Loss function for node nIdx placed at point p
		/// </summary>
		public abstract double NodeLoss(int nIdx, Point p);
		public int NumFunctionCalls { get; protected set; } = 0;
		public int NodesMoved { get; protected set; } = 0;
		public bool snapToVertex = true;

		public OptimizeNodeMetric(SlidingMesh mesh, IList<int>? nodes = null) :
			base(mesh, nodes)
		{ }

		public virtual double NodeLoss(int nIdx, PointOnPolyline pop)
			=> NodeLoss(nIdx, pop.Point);


		/// <summary>
		/// Do a single pass of optimization over all nodes, relaxing as they get closer to a constraint
		/// </summary>
		/// <returns>true if any nodes were moved. false if iteration has converged and nothing moved</returns>
		public override bool OptimizeOnce(ProgressReporter? reporter = null)
		{
			if (reporter == null)
				reporter = ProgressReporter.None();
			// The counters are per pass, not cumulative.
			NodesMoved = 0;     // number of nodes which had their loss function reduced
			NumFunctionCalls = 0;   // Number of calls to the loss function
			if (nodes == null)
				nodes = DefaultNodes();
			int progressIncrement = (int)(nodes.Count / 100.0);
			if (progressIncrement == 0)
				progressIncrement = 1;
			for (int i = 0; i < nodes.Count; i++)	// Step over all nodes in mesh
			{
				var nIdx = nodes[i];
				if (i % progressIncrement == 0)  // Only do progress report every 1%
					reporter.ReportProgressFraction((float)i / (float)nodes.Count);
				if (reporter.CancelRequested)
					return false;
				if (mesh.NodeConstraints[nIdx] >= 0)	// Constrained node
				{
					if (OptimizeOnceSliding(nIdx))
						NodesMoved++;
				}
				else if (mesh.NodeConstraints[nIdx] == ConstraintState.FREE)	// Free node
				{
					if (OptimizeOnceFree(nIdx))
						NodesMoved++;
				}
			}
			return (NodesMoved > 0);
		}

		/// <summary>
		/// Move a node to minimum loss position along the constraint it's attached to
		/// </summary>
		/// <param name="nIdx"></param>
		/// <returns>True if the node was moved</returns>
		public bool OptimizeOnceSliding(int nIdx)
		{
			// A new function taking a parameter describing location along the polyline
			double SearchRadius = 0.1;
			// For constrained nodes, NodeConstraints holds the index into mesh.constraints.
			Polyline constraint = mesh.constraints[(int)mesh.NodeConstraints[nIdx]].polyline;
			double distA, distB;
			mesh.SlideNodeBounds(nIdx, out distA, out distB, SearchRadius);
			// Equal bounds leave an empty interval to search.
			if (distA == distB)
				return false;	// Can't optimize if segment length is 0

			// Bounded optimizer
			PointOnPolyline nOrig = mesh.NodePointOnConstraint[nIdx];
			double dOrig = constraint.DistanceAlong(nOrig);
			Func<double, double> bef = s =>
			{
				PointOnPolyline pnt = constraint.PointAtDistance(s);
				this.NumFunctionCalls++;
				return NodeLoss(nIdx, pnt);
			};
			// The search runs over distance along the constraint, starting at the current distance
			// and bounded by [distA, distB].
			UnivariateMinimizer uni = new UnivariateMinimizer(bef, dOrig, distA, distB);
			uni.Minimize(out double dOpt);
			// Check to see if true answer is exactly on a polyline node, so we can snap to it if it's close.
			// This is to give meshes more regular shaped elements
			if (snapToVertex && uni.stopCondition == FunctionMinimizer.StopCondition.StopXTolerance)
			{
				// Check to see if probe length included the corner node and try to snap the resulting 
				// point to the node if it decreases the loss function by any amount
				PointOnPolyline pnt = constraint.PointAtDistance(dOpt);
				Segment seg = constraint.Segments[pnt.SegmentIndex];
				// These are distances to the segment's two vertices. With dOpt 12, Fraction 0.25
				// and a segment length of 4, lowdist is 11 and highdist is 15.
				double lowdist = dOpt - (pnt.Fraction * seg.Length);
				double highdist = dOpt + ((1 - pnt.Fraction) * seg.Length);

				// Track whether to snap to lower or upper vertex
				double lossOld = uni.fOpt;
				// Check if lower vertex is within bounds
				if (lowdist >= uni.xOptLow)
				{
					double lossLow = bef(lowdist); 
					if (lossLow < lossOld)
					{
						lossOld = lossLow;
						dOpt = lowdist;
					}
				}
				if (highdist <= uni.xOptHigh)
				{
					double lossHigh = bef(highdist); 
					if (lossHigh < lossOld)
					{
						lossOld = lossHigh;
						dOpt = highdist;
					}
				}
			}
			// An exact comparison is used, so any change counts as a move, whatever SlideNode
			// does.
			if (dOpt != dOrig)
			{
				mesh.SlideNode(nIdx, constraint.PointAtDistance(dOpt));
				return true;
			}
			return false;
		}

		public bool OptimizeOnceFree(int nIdx)
		{
			// Find the range to search within
			Point originalpoint = mesh.NodePoints[nIdx];
			// The free search box is the bounding box of the node and its direct neighbours.
			double xmin = originalpoint.X, xmax = originalpoint.X, ymin = originalpoint.Y, ymax = originalpoint.Y;
			List<HalfEdge> halfs = mesh.NodeToHalfEdges(nIdx);
			foreach (var half in halfs)
			{
				int other = mesh.HalfEdgeNodeForward(half);
				Point p = mesh.NodePoints[other];
				xmin = Math.Min(xmin, p.X); xmax = Math.Max(xmax, p.X);
				ymin = Math.Min(ymin, p.Y); ymax = Math.Max(ymax, p.Y);
			}
			// Bound the function within the extents
			Extent ex = new Extent(xmin, xmax, ymin, ymax);
			PointMinimizer minimizer = new PointMinimizer(x => 
					{ this.NumFunctionCalls++; return NodeLoss(nIdx, x); }, 
					originalpoint, ex);
			if (minimizer.Minimize(out Point popt))
			{
				mesh.MovePoint(nIdx, popt);
				return true;
			}
			return false;
		}


	}
}
