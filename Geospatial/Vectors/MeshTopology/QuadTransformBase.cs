/*
 * Builds a stand-alone four-sided ConceptualMesh from patch sides, places nodes along its sides
 * according to NodeMode, and supplies a size function for filling the interior.
 * CloneLocalConceptualMesh creates one cell whose faces are the sides' smoothed lines and returns
 * new PatchSide objects over those faces. AdaptiveSizeFunction triangulates the side points and
 * shrinks sizes where opposite sides come close. The skew method given to the constructor decides
 * whether side arc angles are copied.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Geospatial.Vectors.MeshTopology
{
	public class QuadTransformBase : PatchCommon
	{
		public enum NodeMode
		{
			SIMPLE_QUAD,
			LENGTH,
			SMOOTH,
			SMOOTH_ADAPTIVE,
			SIMPLE_QUAD_LINEAR
		}
		public QuadTransformBase(ConceptualMesh mesh, int cIdx, PatchSide.SkewMethod skewMethod) : base(mesh, cIdx)
		{
			this.skewMethod = skewMethod;
		}

		public ConceptualMesh CloneLocalConceptualMesh(out ISizeFunction sizeFunction, List<PatchSide> sidesIn, out List<PatchSide> sidesOut, NodeMode mode = NodeMode.SIMPLE_QUAD, double numCellsAcross = 5)
		{
			sidesOut = new List<PatchSide>();
			ConceptualMesh localMesh = new ConceptualMesh();
			int cIdx = localMesh.AddCell();

			// Each corner node is the first smoothed point of a side, and face i runs from corner
			// i to corner i+1 modulo 4, so the code expects exactly four sides in order.
			List<int> sideNodes = sidesIn.Select( side => localMesh.AddNode(side.Smooth.First())).ToList();

			double sx = Math.Min(sidesIn[0].Smooth.Length, sidesIn[2].Smooth.Length);
			double sy = Math.Min(sidesIn[1].Smooth.Length, sidesIn[3].Smooth.Length);
			double numCellsOnSmallSide = numCellsAcross + 1;

			// For example, sides of length 100, 60, 120 and 80 with 5 cells across give min(100,
			// 60) / 6 = 10.
			double maxSpacing = Math.Min(sx, sy) / numCellsOnSmallSide;
			for (int i = 0; i < sidesIn.Count; i++)
			{
				int fIdx = localMesh.AddFace(sideNodes[i], sideNodes[(i + 1) % 4]);

				localMesh.FaceRawLine[fIdx] = sidesIn[i].Smooth;

				if ( skewMethod == PatchSide.SkewMethod.LaplaceSkewBC)
				{
					// Every piece of a side must share one arc angle, with null pieces counting as
					// 0; a mismatch throws, and the common angle is stored for the face's first
					// orientation.
					float angle = float.NaN;
					foreach (HalfEdge he in sidesIn[i].SidePieces)
					{
						float a;
						if ( he.IsNull())
							a = 0;
						else
							a = cmesh.FaceHalfArcAngle[he.fIdx][he.orient];
						
						if (float.IsNaN(angle))
							angle = a;
						else if (angle != a)
							throw new DynamicMeshException($"Arc angle mismatch. {angle} vs {a} near fIdx={he.fIdx}");
					}

					localMesh.FaceHalfArcAngle[fIdx] = new Duple<float>(angle, float.NaN);
				}


				localMesh.CellAddFace(cIdx, fIdx);
				PatchSide ps = new PatchSide(localMesh);
				ps.Smooth = localMesh.FaceRawLine[fIdx];
				ps.SidePieces.Add(new HalfEdge(fIdx, 0));
				ps.OriginalPieces = sidesIn[i].OriginalPieces;
				sidesOut.Add(ps);
			}

			if (mode != NodeMode.SMOOTH_ADAPTIVE)
				sizeFunction = new ConstantSizeFunction(maxSpacing);
			else
				sizeFunction = null;

			if ( mode == NodeMode.SIMPLE_QUAD || mode == NodeMode.SIMPLE_QUAD_LINEAR)
			{
				double scx0 = Math.Max(sidesIn[0].Smooth.Length, sidesIn[2].Smooth.Length);
				double scy0 = Math.Max(sidesIn[1].Smooth.Length, sidesIn[3].Smooth.Length);
				// Continuing the example, columns are max(6, round(120 / 10)) = 12 and rows are
				// max(6, round(80 / 10)) = 8. Even sides get the column count and odd sides the
				// row count, so opposite sides match.
				int colsMax = Math.Max((int)numCellsOnSmallSide, (int)Math.Round(scx0 / maxSpacing));
				int rowsMax = Math.Max((int)numCellsOnSmallSide, (int)Math.Round(scy0 / maxSpacing));
				for (int i = 0; i < sidesOut.Count; i++)
				{
					// Uses the side index as the face index, relying on the local mesh numbering
					// faces in the order they were added.
					int fIdx = i;
					int nodeCount = (i % 2 == 0) ? colsMax : rowsMax;

					DiscretizeLine line = new MeshTopology.DiscretizeLine(nodeCount, 1.0);
					localMesh.SetArcNodesFromSmooth(fIdx, line);

					sidesOut[i].Nodes = localMesh.FaceNodeString[fIdx];
				}
			}
			else if (mode == NodeMode.LENGTH)
			{
				for (int i = 0; i < sidesOut.Count; i++)
				{
					int fIdx = i;

					DiscretizeLine line = new MeshTopology.DiscretizeLine(maxSpacing, false);
					localMesh.SetArcNodesFromSmooth(fIdx, line);

					sidesOut[i].Nodes = localMesh.FaceNodeString[fIdx];
				}
			}
			else if (mode == NodeMode.SMOOTH)
			{
				for (int i = 0; i < sidesOut.Count; i++)
				{
					int fIdx = i;

					DiscretizeLine line = new MeshTopology.DiscretizeLine(maxSpacing, true);
					localMesh.SetArcNodesFromSmooth(fIdx, line);

					sidesOut[i].Nodes = localMesh.FaceNodeString[fIdx];
				}
			}
			else if (mode == NodeMode.SMOOTH_ADAPTIVE)
			{
				sizeFunction = AdaptiveSizeFunction(sidesOut, Math.Max( 1.0, numCellsAcross));

				for (int i = 0; i < sidesOut.Count; i++)
				{
					int fIdx = i;

					DiscretizeLine line = new MeshTopology.DiscretizeLine(sizeFunction, true);
					localMesh.SetArcNodesFromSmooth(fIdx, line);

					sidesOut[i].Nodes = localMesh.FaceNodeString[fIdx];
				}
			}

			return localMesh;
		}

		public ISizeFunction AdaptiveSizeFunction( List<PatchSide> sides, double adaptiveCellsAcross = 5)
		{
			// Each side contributes all but its last point, hence the four subtracted.
			int count = sides[0].Smooth.PointCount + sides[1].Smooth.PointCount + sides[2].Smooth.PointCount + sides[3].Smooth.PointCount - 4;
			Polygon tinPoly = new Polygon(count);
			tinPoly.TrackZ();
			tinPoly.TrackM();

			for (int i = 0; i < sides.Count; i++)
			{
				Polyline line = sides[i].Smooth;
				double spacing = line.Length / adaptiveCellsAcross;

				for (int j = 0; j < (line.PointCount - 1); j++)
				{
					double smallestSpaceNeeded = spacing;
					// M holds a bit for the side a point lies on, and a corner point also gets the
					// previous side's bit; for example, the first point of side 1 gets 0b0011. Z
					// holds the spacing needed there, which at a corner is the smaller of the two
					// sides' length over cells across.
					int m = (1 << i);
					if (j ==0)
					{
						int windowIdx = (i + 3) % 4;
						m = m | (1 << windowIdx);
						smallestSpaceNeeded = Math.Min(smallestSpaceNeeded, sides[windowIdx].Smooth.Length / adaptiveCellsAcross);
					}

					tinPoly.Add(line.Points[j], smallestSpaceNeeded, m);
				}
			}

			tinPoly.Reverse();
			TriangulationParameters tp = new TriangulationParameters()
			{
				EnforcedMBR = tinPoly.Extent.RatioAroundCenter(5.0)
			};

			DynamicTINFactory<NativePredicates> dcpsf = new DynamicTINFactory<NativePredicates>(tp);
			dcpsf.AddPerimeter(tinPoly);
			dcpsf.ComputeTIN();
			int[] sideMembership = dcpsf.Tin.M.Select(m => (int)m).ToArray();
			bool OppositeSides(int n0, int n1)
			{
				// Only a pair lying on sides 0 and 2, or on sides 1 and 3, counts; a corner
				// carries two adjacent bits, so it never forms an exact match.
				int combo = sideMembership[n0] | sideMembership[n1];
				return combo == 0b0101 || combo == 0b1010;
			}

			Tin tin = dcpsf.Tin;
			var tri = tin.TriangleDefinition;
			for (int tIdx = 0; tIdx < tin.TriangleCount; tIdx++)
			{
				if ( !tri[tIdx].IsDeleted)
				{ 
					for (int rIdx = 0; rIdx < 3; rIdx++)
					{
						if (tri[tri[tIdx].AdjacentTriangleIdx(rIdx)].IsDeleted)
							continue;

						int n0 = tri[tIdx].Point(rIdx);
						int n1 = tri[tIdx].Point((rIdx + 1) % 3);
						int n2 = tri[tIdx].Point((rIdx + 2) % 3);
						if (!OppositeSides(n0, n1))
							continue;

						// make sure it is a boundary edge
						bool boundaryEdge0 = !tri[tri[tIdx].AdjacentTriangleIdx((rIdx + 1) % 3)].IsDeleted;
						bool boundaryEdge1 = !tri[tri[tIdx].AdjacentTriangleIdx((rIdx + 2) % 3)].IsDeleted;

						// prepare to compute to opposing pair distances
						double d01 = tin.Points[n0].DistanceTo(tin.Points[n1]);
						double d20 = d01, d21 = d01;

						if (!boundaryEdge0)
						{
							if (OppositeSides(n0, n2))
							{
								Segment seg = new Segment(tin.Points[n1], tin.Points[n2]);
								d20 = seg.DistanceToPoint(tin.Points[n0]);
							}
						}
						if (!boundaryEdge1)
						{
							if (OppositeSides(n1, n2))
							{
								Segment seg = new Segment(tin.Points[n2], tin.Points[n0]);
								d21 = seg.DistanceToPoint(tin.Points[n1]);
							}
						}

						tin.Z[n0] = Math.Min(tin.Z[n0], d20 / adaptiveCellsAcross);
						tin.Z[n1] = Math.Min(tin.Z[n1], d21 / adaptiveCellsAcross);
					}
				}

			}

			TinSizeFunction.NodeState[] states = new TinSizeFunction.NodeState[0];
			TinSizeFunction result = new TinSizeFunction(tin, 0.2, states);
			return result;

		}
	}
}
