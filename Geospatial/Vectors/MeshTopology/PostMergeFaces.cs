/*
 * Removes interior nodes that have exactly four incident cells, at least two of them triangles,
 * replacing the node and its spokes with one new edge joining two opposite spoke tips.
 * OptimizeOnce picks the candidate nodes. TryMerge scores both possible new edges by the angles
 * they make at the spoke tips, and CheckMerge rejects constrained spokes or oversized cell pairs.
 * DoMerge then rebuilds the two cells around the new edge.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Utility.Extensions;

namespace Geospatial.Vectors.MeshTopology
{
	public class PostMergeFaces : MeshOptimizer
	{
		public PostMergeFaces(SlidingMesh mesh) : base(mesh) { }

		public override bool OptimizeOnce(Utility.Progress.ProgressReporter reporter = null)
		{
			if (nodes == null)
				nodes = DefaultNodes();

			// Progress is reported about every 1% of nodes; for example, 250 nodes give a block of
			// 2, and fewer than 100 nodes report on every node.
			int blockSize = (int)(nodes.Count / 100.0);
			if (blockSize == 0)
				blockSize = 1;

			bool changed = false;
			for (int nIdx = 0; nIdx < nodes.Count; nIdx++)
			{
				int n = nodes[nIdx];

				if (reporter != null)
				{
					if (((nIdx) % blockSize) == 0)
						reporter.ReportProgressFraction((float)(nIdx) / (float)nodes.Count);
					if (reporter.CancelRequested)
						return false;
				}

				int triCount = 0;
				int degSum = 0;
				foreach (int crossCIdx in mesh.NodeToCells(n))
				{
					degSum++;
					if (mesh.CellNumSides(crossCIdx) == 3)
						triCount++;
				}

				if (degSum == 4 && triCount >= 2 && TryMerge(mesh, n))
					changed = true;
			}

			return changed;
		}

		bool CheckMerge(SlidingMesh mesh, HalfEdge he0, HalfEdge he2)
		{
			if (mesh.FaceConstraints[he0.fIdx] >= 0 || mesh.FaceConstraints[he2.fIdx] >= 0)
				return false;

			int cIdx0 = mesh.HalfEdgeToCell(he0);
			int cIdx1 = mesh.HalfEdgeToOppositeCell(he0);
			if (mesh.CellNumSides(cIdx0) + mesh.CellNumSides(cIdx1) > 7)
				return false;

			int cIdx2 = mesh.HalfEdgeToCell(he2);
			int cIdx3 = mesh.HalfEdgeToOppositeCell(he2);
			if (mesh.CellNumSides(cIdx2) + mesh.CellNumSides(cIdx3) > 7)
				return false;

			return true;
		}

		bool TryMerge(SlidingMesh mesh, int nIdx)
		{
			void SpokeAngles(HalfEdge he, HalfEdge heOpp, out double angleCCW, out double angleCW)
			{
				// Here nCenter is the outer end of the opposite spoke, so both angles are measured
				// at this spoke's tip, between the candidate new edge and the neighboring nodes
				// around the cells, and negative angles get 2π added.
				int nCenter = mesh.HalfEdgeNodeForward(heOpp);

				int ccwEnd = mesh.HalfEdgeNodeForward(he);
				int ccw = mesh.HalfEdgeNodeForward(mesh.HalfEdgeNextByCell(he));
				int cw = mesh.HalfEdgeNodeBack(mesh.HalfEdgePrevByCell(mesh.HalfEdgeFlip(he)));

				Vector v;

				v = mesh.NodePoints[ccw] - mesh.NodePoints[ccwEnd];
				angleCCW = Vector.AngleBetweenRads(v, mesh.NodePoints[nCenter] - mesh.NodePoints[ccwEnd]);
				if (angleCCW < 0.0)
					angleCCW = angleCCW + 2.0 * Math.PI;

				v = mesh.NodePoints[nCenter] - mesh.NodePoints[ccwEnd];
				angleCW = Vector.AngleBetweenRads(v, mesh.NodePoints[cw] - mesh.NodePoints[ccwEnd]);
				if (angleCW < 0.0)
					angleCW = angleCW + 2.0 * Math.PI;
			}

			List<HalfEdge> spokes = mesh.NodeToSortedHalfEdges(nIdx);
			SpokeAngles(spokes[0], spokes[2], out double w00, out double v00);
			SpokeAngles(spokes[1], spokes[3], out double w11, out double v11);
			SpokeAngles(spokes[2], spokes[0], out double w22, out double v22);
			SpokeAngles(spokes[3], spokes[1], out double w33, out double v33);

			double MaxWavint = double.MaxValue;
			if (CheckMerge(mesh, spokes[1], spokes[3]))
			{
				// Joining tips 0 and 2 uses the separate angles at those tips and the summed
				// angles at tips 1 and 3. The candidate with the smaller maximum wins, a maximum
				// of π or more is refused, and ties or two refused candidates merge nothing.
				MaxWavint = Math.Max(Math.Max(Math.Max(w22, v22), Math.Max(w00, v00)), Math.Max(w11 + v11, w33 + v33));
			}

			double MaxWavext = double.MaxValue;
			if (CheckMerge(mesh, spokes[0], spokes[2]))
			{
				MaxWavext = Math.Max(Math.Max(Math.Max(w33, v33), Math.Max(w11, v11)), Math.Max(w22 + v22, w00 + v00));
			}

			if (MaxWavint < MaxWavext && MaxWavint < Math.PI)
			{
				return DoMerge(mesh, spokes);
			}
			else if (MaxWavext < MaxWavint && MaxWavext < Math.PI)
			{
				// Rotating the list by one position moves the odd spokes into the even slots, so
				// DoMerge joins the tips of spokes 1 and 3 instead.
				spokes.RotateBackward(1);
				return DoMerge(mesh, spokes);
			}

			return false;
		}

		public bool DoMerge(SlidingMesh mesh, List<HalfEdge> spokes)
		{
			void AddFaces(HalfEdge heStart, HalfEdge heStop, List<HalfEdge> faces)
			{
				// should be only 2, but if there are symmetries faces[0] and faces[2] could be confused
				// here require cells with 4 sides
				HalfEdge he = heStart;
				// Walks at most five half-edges around the cell from heStart and stops at heStop's
				// face, so face0 and face1 gather the outer boundaries on either side of the new
				// edge.
				for (int i = 4; i >= 0; i--)
				{
					he = mesh.HalfEdgeNextByCell(he);
					if (he.fIdx == heStop.fIdx)
						break;
					faces.Add(he);
				}
			}

			List<HalfEdge> face0 = new List<HalfEdge>();
			List<HalfEdge> face1 = new List<HalfEdge>();
			HalfEdge he0 = spokes[0];
			HalfEdge he1 = spokes[1];
			HalfEdge he2 = spokes[2];
			HalfEdge he3 = spokes[3];

			AddFaces(he0, he1, face0);
			AddFaces(he1, he2, face0);
			AddFaces(he2, he3, face1);
			AddFaces(he3, he0, face1);

			int nCenter = mesh.HalfEdgeNodeBack(he0);
			int n0 = mesh.HalfEdgeNodeForward(he0);
			int n1 = mesh.HalfEdgeNodeForward(he2);
			mesh.DeleteNodeCascade(nCenter);

			// The new edge runs from the tip of spoke 0 to the tip of spoke 2, used with
			// orientation 1 in face0's cell and 0 in face1's.
			int newFIdx = mesh.AddFace(n0, n1);
			face0.Add(new HalfEdge(newFIdx, 1));
			face1.Add(new HalfEdge(newFIdx, 0));

			int cIdx0 = mesh.AddCell(face0);
			int cIdx1 = mesh.AddCell(face1);

			return true;
		}

		protected override IList<int> DefaultNodes()
		{
			return mesh.InternalNodes();
		}
	}
}
