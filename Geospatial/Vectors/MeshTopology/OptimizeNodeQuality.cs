using System;
using System.Collections.Generic;
using Microsoft.Extensions.Logging;
using Utility.Core;

namespace Geospatial.Vectors.MeshTopology
{
	// This class knows about quadrilaterals
	public class OptimizeNodeQuality : OptimizeNodeMetric
	{
		/// <summary>
		/// The cache is rebuilt only when a different node is requested. Repeated calls for the
		/// same node reuse the neighbour positions captured the first time.
		/// </summary>
		protected int nIdxCached = -1;
		private List<Polygon> CacheCellPolygons;
		private double CacheCCScale;	// The cell length scale measured by sum of areas of all possible cells

		// Relative weights of different loss functions
		public double scaleLossFactor = 30.0;
		public double circumcenterLossFactor = 30.0;	 // Center of voronoi tesselation lies outside convex hull of triangles
		public double oppositeAngleLossFactor = 100.0;  // Only applies to quadrilaterals - tries to make the diagonals equal, forming a square
		public readonly double epsLength = 1e-10;

		public OptimizeNodeQuality(SlidingMesh mesh, IList<int>? nodes = null) :
		base(mesh, nodes)
		{
			CacheCellPolygons = new List<Polygon>();
		}

		// Term 1
		public override double NodeLoss(int nIdx, Point p)
		{
			// Requires quadrilateral cells
			this.CacheNode(nIdx);
			double loss = 0.0;
			// Circumcenter clearance loss
			if (this.circumcenterLossFactor > 0)
				loss += this.circumcenterLossFactor * this.CircumcenterClearanceLoss(nIdx, p);
			// Opposite side balance and orthongonality loss
			if (this.oppositeAngleLossFactor > 0)
				loss += this.oppositeAngleLossFactor * this.OrthoQuadLoss(nIdx, p);
			// Check that all surrounding faces are similar in length to their face target for smoothing
			if (this.scaleLossFactor > 0)
				loss += this.scaleLossFactor * this.ScaleLoss( nIdx, p);
			return loss;
		}

		/// <summary>
		/// Approximate the circumcenter of a polygon by averaging the circumcenters
		/// of the triangles formed by consecutive vertices
		/// </summary>
		/// <param name="poly">polygon to find the center of</param>
		private Point ApproxCircumcenter(Polygon poly)
		{
			Point center = new Point(0, 0);
			int count = poly.Count;
			// A triangle has one circumcenter. An n-gon averages n rotating triples, so a quad
			// averages 4.
			int triangles = (count == 3) ? 1 : count;
			for (int i = 0; i < triangles; i++)
			{
				var tri = new Triangle(poly.Points[i], poly.Points[(i + 1) % count], poly.Points[(i + 2) % count]);
				center += tri.CircumCircleCenter();
			}
			center *= 1.0 / triangles;
			return center;
		}

		/// <summary>
		/// Penalize circumcenters that lie close to or outside the edges of their cells
		/// </summary>
		/// <param name="nIdx">node being moved</param>
		/// <param name="point">trial location of the node</param>
		private double CircumcenterClearanceLoss(int nIdx, Point point)
		{
			double sharpness = 10.0;
			double loss = 0.0;
			this.CacheNode(nIdx);
			foreach (Polygon poly in CacheCellPolygons)
			{
				// CacheNode rotates every ring so the node comes first, which lets index 0 be
				// overwritten with the trial point.
				poly.Points[0] = point;		// First point of each cached polygon is the node
				Point cc = ApproxCircumcenter(poly);
				foreach (Segment seg in poly.Segments)
				{
					double dist = seg.PerpendicularSignedDistance(cc);
					// The exponent is capped at 10, so each segment adds at most e^10. With dist
					// equal to 0.1 of the scale, the term is exp(-1), about 0.37.
					loss += Math.Exp(-Math.Max(-10.0, sharpness * dist / CacheCCScale));
				}
			}
			return loss;
		}

		/// <summary>
		/// Penalize quadrilaterals whose opposite angles don't sum to pi
		/// </summary>
		/// <param name="nIdx">node being moved</param>
		/// <param name="point">trial location of the node</param>
		private double OrthoQuadLoss(int nIdx, Point point)
		{
			this.CacheNode(nIdx);
			double loss = 0.0;
			foreach (Polygon poly in CacheCellPolygons)
			{
				if (poly.Count == 4)
				{
					poly.Points[0] = point;
					IReadOnlyList<Segment> segs = poly.Segments;
					double twoPi = 2 * Math.PI;
					// These are turning angles wrapped into [0, 2π). Opposite turns summing to π
					// is the same as opposite interior angles summing to π.
					double[] turns = new double[]
					{
						(twoPi + segs[1].Bearing - segs[0].Bearing) % twoPi,
						(twoPi + segs[2].Bearing - segs[1].Bearing) % twoPi,
						(twoPi + segs[3].Bearing - segs[2].Bearing) % twoPi,
						(twoPi + segs[0].Bearing - segs[3].Bearing) % twoPi
					};
					loss += Math.Abs(turns[0] + turns[2] - Math.PI) + Math.Abs(turns[1] + turns[3] - Math.PI);
				}
			}
			return loss;
		}

		/// <summary>
		/// Penalize faces attached to the node whose length differs from their target length
		/// </summary>
		/// <param name="nIdx">node being moved</param>
		/// <param name="point">trial location of the node</param>
		private double ScaleLoss(int nIdx, Point point)
		{
			double loss = 0.0;
			foreach (HalfEdge he in mesh.NodeToHalfEdges(nIdx))
			{
				double length = mesh.NodePoints[mesh.HalfEdgeNodeForward(he)].DistanceTo(point);
				double target = mesh.FaceTargetLength[he.fIdx];
				if (target < 0)		// No target length for this face
					continue;
				// The ratio is symmetric, so both double and half the target give 2 and a loss of
				// 1. A zero length gives an infinite loss.
				double ratio = (length > target) ? length / target : target / length;
				loss += Math.Pow(ratio - 1, 4);
			}
			return loss;
		}

		/// <summary>
		/// Cache all polygons connected to this node
		/// </summary>
		/// <param name="nIdx">node who's faces are being cached</param>
		protected void CacheNode(int nIdx)
		{
			if (nIdxCached == nIdx)
				return;
			// Turn the node and surrounding nodes into 3 or 4-sided polygons
			this.nIdxCached = nIdx;
			CacheCellPolygons.Clear();
			CacheCCScale = 0.0;
			List<int> cells = mesh.NodeToCells(nIdx);
			foreach (int cIdx in cells)    // for each cell in halfedge
			{
				// Collect the counter-clockwise centered cell points
				List<Point> ring = new List<Point>();
				List<Point>? other = null;
				List<HalfEdge> faces = mesh.CellFaces[cIdx];
				for (int k = 0; k < faces.Count; k++)
				{
					int nIdx1 = mesh.HalfEdgeNodeBack(faces[k]);
					// Points before the node are set aside and appended after, which puts the node
					// first in the ring.
					if (nIdx1 == nIdx)  // Internal Quad: Start other polygon boundary when nIdx1 is first reached
					{
						other = ring;
						ring = new List<Point>();
					}
					ring.Add(mesh.NodePoints[nIdx1]);
				}
				ring.AddRange(other);
				if (mesh.CellTypes[cIdx] == SlidingMesh.CellType.CELL_2D)	// Only optimize polygon meshes
				{
					var poly = new Polygon(ring);
					CacheCellPolygons.Add(poly);
					// Area is negative for counter-clockwise rings, so only interior cells add to
					// the scale.
					CacheCCScale += Math.Max(0.0, -poly.Area);  // Only positive for counter-clockwise (interior) cells
				}
			}
			// The square root turns the summed area into a length; for example, two cells of area
			// 2 give 2. The floor keeps the division in the clearance loss away from zero.
			CacheCCScale = Math.Max(1e-8, Math.Sqrt(CacheCCScale));
		}
	}	// end class

}	// namespace
