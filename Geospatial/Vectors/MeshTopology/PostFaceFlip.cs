/*
 * Flips the shared edge of two adjacent triangles when a chosen rule favors the other diagonal,
 * sweeping all faces for up to five passes. TestShouldFlip applies exactly one rule, chosen in
 * this order: node degree when degreeThreshold is positive, else the in-circle test, else edge
 * length. Apply calls TestShouldFlip for each face before FlipFace.
 */
using System;


namespace Geospatial.Vectors.MeshTopology
{
	public class PostFaceFlip : MeshPostprocess
	{
		public bool useFaceLength = false;
		public bool useDelaunay = false;
		public int degreeThreshold = 14;
		public PostFaceFlip(SlidingMesh mesh) : base(mesh) { }
		public bool TestShouldFlip(int fIdx)
		{
			int cIdxA = mesh.FaceCells[fIdx].A;
			if (cIdxA < 0) return false;
			int cIdxB = mesh.FaceCells[fIdx].B;
			if (cIdxB < 0) return false;
			if (mesh.CellFaces[cIdxA].Count != 3) return false;
			if (mesh.CellFaces[cIdxB].Count != 3) return false;

			HalfEdge he0 = new HalfEdge(fIdx, 0);
			int n0 = mesh.FaceNodes[fIdx][0];
			int n1 = mesh.FaceNodes[fIdx][1];

			HalfEdge hen0 = mesh.HalfEdgeNextByCell(he0);
			HalfEdge hen1 = mesh.HalfEdgeNextByCell(mesh.HalfEdgeFlip(he0));
			int n2 = mesh.HalfEdgeNodeForward(hen0);
			int n3 = mesh.HalfEdgeNodeForward(hen1);

			if (degreeThreshold > 0)
			{
				int dN0 = mesh.NodeDegree(n0);
				int dN1 = mesh.NodeDegree(n1);
				// After a flip, n0 and n1 each lose an edge and n2 and n3 each gain one. For
				// example, degrees 8 and 8 give 128, which is at least 14 squared over 2 = 98;
				// opposite degrees 5 and 5 become 6 and 6, giving 72, so the flip is taken.
				int dOldSq = dN0 * dN0 + dN1 * dN1;

				int dN2 = mesh.NodeDegree(n2) + 1;
				int dN3 = mesh.NodeDegree(n3) + 1;
				int dNewSq = dN2 * dN2 + dN3 * dN3;
				double minFlipDegreeSquare = ((double)degreeThreshold * degreeThreshold) / 2;

				return (dOldSq >= minFlipDegreeSquare) && dNewSq < dOldSq;
			}

			if ( useDelaunay )
			{
				double sl = NativePredicates.InCircle(mesh.NodePoints[n2], mesh.NodePoints[n0], mesh.NodePoints[n1], mesh.NodePoints[n3]);
				return sl > 0;
			}

			if (useFaceLength)
			{
				double l0Sq = mesh.NodePoints[n2].DistanceSquaredTo(mesh.NodePoints[n3]);
				double l1Sq = mesh.NodePoints[n0].DistanceSquaredTo(mesh.NodePoints[n1]);
				return (l0Sq < l1Sq);
			}

			return false;
		}
		public override void Apply(Utility.Progress.ProgressReporter reporter = null)
		{
			if (reporter == null)
				reporter = Utility.Progress.ProgressReporter.None();

			int execFlip = 0;
			int passCount = 5;
			double passFraction = 1.0 / passCount;
			for (int pass = 0; pass < passCount; pass++)
			{
				int execYes = 0;
				execFlip = 0;
				foreach (var fIdx in mesh.FaceIterator())
				{
					if (TestShouldFlip(fIdx))
					{
						execYes++;
						if (mesh.FlipFace(fIdx))
							execFlip++;
					}

					if (reporter.CancelRequested)
						return;
				}

				reporter.ReportProgressFraction((float)((pass + 1) * passFraction));

				// Stops early once a whole pass performs no flip.
				if (execFlip == 0)
					break;
			}
		}
	}
}
