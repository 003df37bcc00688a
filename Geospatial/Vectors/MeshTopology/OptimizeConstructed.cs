using System;
using System.Collections.Generic;
using Microsoft.Extensions.Logging;
using Utility.Core;

namespace Geospatial.Vectors.MeshTopology
{

/// <summary>
/// Class for optimizing meshes by moving nodes to constructed points
/// </summary>
public partial class OptimizeConstructed : MeshOptimizer
{
	/// <summary>
	/// Value (between 0 and 1) specifying how much to nudge convex boundary nodes
	/// 
	/// -1 means no nudging (default), 0 means a little nudging, 
	/// and 1 means avoids overlapping mesh lines by keeping the node at its original position.
	/// </summary>
	public double nudgeConvex = -1;

	public OptimizeConstructed(SlidingMesh mesh, IList<int>? nodes = null) :
		base(mesh, nodes)
	{ }



	/// <summary>
	/// Do a single pass of optimization over all nodes: Move each node to the function minimizing point
	/// </summary>
	/// <returns>true if any nodes were moved. false if iteration has converged and nothing moved</returns>
	public override bool OptimizeOnce(Utility.Progress.ProgressReporter? reporter = null)
	{
		if (reporter == null)
			reporter = Utility.Progress.ProgressReporter.None();
		if (nodes == null)
			nodes = DefaultNodes();
		int movedCount = 0;		// nodes moved
		// Reports about every 1% of nodes. With 250 nodes the step is 2; below 100 nodes it would
		// be 0, so it is raised to 1.
		int progressIncrement = (int)(nodes.Count / 100.0);
		if (progressIncrement == 0)
			progressIncrement = 1;
		for (int i = 0; i < nodes.Count; i++)	// Step over all nodes in mesh
		{
			var nIdx = nodes[i];
			if (i % progressIncrement == 0)  // Only do progress report every 1%
				reporter.ReportProgressFraction((float)i / (float)nodes.Count);
			// Cancelling returns false, the same value as convergence.
			if (reporter.CancelRequested)
				return false;
			{
				if (this.ConstructedPoint(nIdx, out double nx, out double ny))	// Use optimum point from derived class
				{
					if (!double.IsFinite(nx) || !double.IsFinite(ny))
					{
						// The node's current position is put into the message, since the
						// constructed values are not finite.
						nx = mesh.NodePoints[nIdx].X;
						ny = mesh.NodePoints[nIdx].Y;
						throw new OptimizeException($"Non-finite constructed point at {nx} {ny}");
					}
					// Nudging happens before the move, so constrained nodes slide toward the
					// nudged point.
					if ( nudgeConvex >= 0 )
						NudgePoint(nIdx, ref nx, ref ny);

					// If this node is constrained, move it as close to the optimal point as it can get
					bool success = false;
					Point nPoint = new Point(nx, ny);
					// A non-negative value is a constraint index. Nodes in any other state besides
					// FREE are never moved.
					if (mesh.NodeConstraints[nIdx] >= 0)	// Constrained node
						success = mesh.SlideNode(nIdx, nPoint);
					else if (mesh.NodeConstraints[nIdx] == ConstraintState.FREE)	// Free node
						success = mesh.MovePoint(nIdx, nPoint);

					if (success)
						movedCount++;
				}
			}
		}
		return (movedCount > 0);
	}

	/// <summary>
	/// Move a point to the left of surrounding mesh polygons - making them concave if they were convex.
	/// This will reduce the chance of overlapping mesh lines.
	/// </summary>
	/// <param name="nIdx"></param>
	/// <param name="x"></param>
	/// <param name="y"></param>
	public void NudgePoint(int nIdx, ref double x, ref double y)
	{
		if ( nudgeConvex < 0 )
			return;
		// Find internal quad-sharing nodes where surrounding polys are convex and an internal angle is close to 180
		Point origin = mesh.NodePoints[nIdx]; 
		// At 1 or above, the node stays where it is and the constructed point is discarded.
		if ( nudgeConvex >= 1 )
		{
			//  Keep the node at its original position
			x = origin.X;   
			y = origin.Y;
			return;
		}

		// Project the convex polygon's largest internal angle to a point further inside the polygon
		List<HalfEdge> halfs = mesh.NodeToSortedHalfEdges(nIdx);
		Point pnt = new Point(x, y);  
		// Only nudge into polygons, not into external regions
		void NudgeLeftOfLine(int n1, int n2)
		{
			// Define the inner scaling segment Line(n1,n2) then move the node to a line extension
			Point p1 = (1- nudgeConvex) * mesh.NodePoints[n1] + nudgeConvex * origin;
			Point p2 = (1- nudgeConvex) * mesh.NodePoints[n2] + nudgeConvex * origin;
			// Is the point already in the inner polygon?
			if (NativePredicates.CounterClockwise(pnt, p1, p2) > 0)
				return;
			// pnt accumulates across calls, so each line clips the result of the previous ones.
			if (NativePredicates.CounterClockwise(origin, p1, p2) < 0) // If neither, move to non-self-crossing value
				pnt = origin;
			else	// pnt is on other side of line, so nudge it
				Segment.IntersectsLineSegment(pnt, origin, p1, p2, out pnt);
		}
		// Iterate over halfedges attached to nIdx
		//   For each face to the left, get the other side's opposite vert
		for (int i = 0; i < halfs.Count; i++)
		{
			int f1 = mesh.HalfEdgeToCell(halfs[i]);	// The adjacent face
			// A negative cell index is the exterior, which is never nudged into.
			if (f1 >= 0)
			{
				int j = (i + 1) % halfs.Count;	// Next halfedge that shares nIdx
				int a = mesh.HalfEdgeNodeForward(halfs[i]);	// half edge points
				int b = mesh.HalfEdgeNodeForward(halfs[j]);
				NudgeLeftOfLine(a,b);
				// For quads, the lines from each edge neighbour to the far corner of the cell are
				// also applied.
				if (mesh.CellNumSides(f1) > 3)	// Cells with more than three sides: also nudge across the cell
				{
					HalfEdge he = halfs[i];								// Current halfedge
					HalfEdge f2 = mesh.HalfEdgeFlip(halfs[j]);		// Half on other side
					int opposite1 = mesh.HalfEdgeNodeForward(mesh.HalfEdgeNext(he));    // next across
					NudgeLeftOfLine(a, opposite1);
					int opposite2 = mesh.HalfEdgeNodeBack(mesh.HalfEdgePrev(f2));                         // next across
					NudgeLeftOfLine(opposite2, b);
				}
			}
		}
		x = pnt.X;
		y = pnt.Y;
	}
}
}
