/*
 * Splits four-sided cells along a diagonal when the circumcircles of the two triangles that
 * diagonal forms lie far apart relative to the cell's size. TestShouldSplit chooses the diagonal
 * and its end nodes, and Apply calls SplitCell for every cell where the test returns true.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Utility.Extensions;

namespace Geospatial.Vectors.MeshTopology
{
	public class PostSplitQuads : MeshPostprocess
	{
		public double circumcenterThreshold = 0.15;
		public PostSplitQuads(SlidingMesh mesh) : base(mesh) { }
		public PostSplitQuads(SlidingMesh mesh, double circumcenterThreshold) : base(mesh) 
		{
			this.circumcenterThreshold = circumcenterThreshold;
		}

		public bool TestShouldSplit(int cIdx, out int nodeA, out int nodeB) 
		{
			nodeA = -1;
			nodeB = -1;

			if (mesh.CellFaces[cIdx].Count != 4) return false;

			List<int> nodes = mesh.CellToNodes(cIdx);
			List<Point> p = nodes.Select(i => mesh.NodePoints[i]).ToList();

			List<Point> center = new List<Point>();
			for (int i = 0; i < p.Count; i++)
				center.Add(Triangle.ComputeCircumCircle(p[i], p[(i + 1) % p.Count], p[(i + 2) % p.Count]).Center);

			Vector currentVector;

			currentVector = p[2] - p[0];
			currentVector = currentVector.UnitVector();
			Vector v0 = currentVector.Perpendicular(clockwise: true);
			currentVector = center[2] - center[0];
			double m0 = currentVector.Dot(v0);

			currentVector = p[3] - p[1];
			currentVector = currentVector.UnitVector();
			Vector v1 = currentVector.Perpendicular(clockwise: true);
			currentVector = center[3] - center[1];
			double m1 = currentVector.Dot(v1);

			// The threshold scales with the square root of the area; for example, area 100 and the
			// default 0.15 require a separation above 1.5, and only the diagonal with the larger
			// separation is tried.
			double area = Math.Sqrt(mesh.CellSimpleArea(cIdx));
			if (m0 > m1)
			{
				if (m0 > circumcenterThreshold * area)
				{
					nodeA = nodes[0];
					nodeB = nodes[2];
					return true;
				}
			}
			else if (m1 > circumcenterThreshold * area)
			{
				nodeA = nodes[1];
				nodeB = nodes[3];
				return true;
			}

			return false;
		}

		public override void Apply(Utility.Progress.ProgressReporter reporter = null)
		{
			if (reporter == null)
				reporter = Utility.Progress.ProgressReporter.None();

			int execCount = 0;
			foreach (int cIdx in mesh.CellIterator())
			{
				if (TestShouldSplit(cIdx, out int nodeA, out int nodeB))
				{
					if (mesh.SplitCell(nodeA, nodeB))
						execCount++;
				}
			}
		}
	}
}
