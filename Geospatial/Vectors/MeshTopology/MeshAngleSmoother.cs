/*
 * Proposes a node position as the mean of candidate points. Each candidate rotates the node about
 * a neighbour so that it splits the angle there in a set ratio: quads use face target lengths, and
 * other pairs of cells with at most four sides use their side counts.
 */
using System;
using System.Collections.Generic;

namespace Geospatial.Vectors.MeshTopology;

public class MeshAngleSmoother : OptimizeConstructed
{
	public MeshAngleSmoother(SlidingMesh mesh, IList<int>? nodes = null) : base(mesh, nodes) { }


	/// <summary>
	/// Returns false with NaN coordinates when no cell around the node contributes.
	/// </summary>
	public override bool ConstructedPoint(int nIdx, out double x, out double y)
	{
		var sum = new Point(0, 0);
		var weight = 0;
		var heList = mesh.NodeToSortedHalfEdges(nIdx);
		for (int i = 0; i < heList.Count; i++) {
			var he = heList[i];
			var oppositeCell = mesh.HalfEdgeToOppositeCell(he);
			var heFaceIndex = mesh.HalfEdgeToCell(he);

			if (heFaceIndex >= 0)
			{
				var heNode = mesh.HalfEdgeNodeForward(he);
				var heFaceSides = mesh.CellNumSides(heFaceIndex);
				var heNextByCell = mesh.HalfEdgeNextByCell(he);
				var nextNode = mesh.HalfEdgeNodeForward(heNextByCell);

				if (heFaceSides == 4) {
					++weight;
					var ccwEdge = mesh.HalfEdgeNextByCell(heNextByCell);
					var ccwNode = mesh.HalfEdgeNodeForward(ccwEdge);
					var nextInList = heList[(i + 1) % heList.Count];   // CCW
					var heArea = mesh.FaceTargetLength[he.fIdx] + mesh.FaceTargetLength[ccwEdge.fIdx];
					var opArea = mesh.FaceTargetLength[heNextByCell.fIdx] + mesh.FaceTargetLength[nextInList.fIdx];
					// Equal target length sums give atan(1) = π/4 and an even split.
					var angleAbc = Math.Atan(heArea / opArea);
					sum += BisectingPoint(nIdx, heNode, nextNode, ccwNode, Math.PI / 2 - angleAbc, angleAbc);
				}
				if (oppositeCell >= 0)
				{
					var otherSides = mesh.CellNumSides(oppositeCell);
					if (otherSides <= 4 && heFaceSides <= 4)
					{
						var flipNode = mesh.HalfEdgeNodeBack(mesh.HalfEdgePrevByCell(mesh.HalfEdgeFlip(he)));
						++weight;
						sum += BisectingPoint(nIdx, flipNode, heNode, nextNode, otherSides, heFaceSides);
					}
				}
			}
		}
		if (weight == 0) {
			x = y = double.NaN;
			return false;
		}
		x = sum.X/weight;
		y = sum.Y/weight;
		return true;
	}

	/// <summary>
	/// Integer division turns side counts into interior angles in degrees, 4 giving 90 and 3 giving
	/// 60; only their ratio is used, so a quad beside a triangle gives 0.6.
	/// </summary>
	public Point BisectingPoint(int N, int A, int B, int C, int nSidesCW, int nSidesCCW)
	{
		double angleCW = 180 - 360 / nSidesCW;
		double angleCCW = 180 - 360 / nSidesCCW;
		return BisectingPoint(N, A, B, C, angleCW, angleCCW);
	}

	/// <summary>
	/// rCC and rC are the angles from BN to BC and to BA; BN is rotated so that its angle from BC
	/// becomes their sum times angleCW over the total.
	/// </summary>
	public Point BisectingPoint(int N, int A, int B, int C, double angleCW, double angleCCW)
	{
		var vN = (mesh.NodePoints[N] - mesh.NodePoints[B]);
		var vNUnit = vN.UnitVector();
		var cU = (mesh.NodePoints[C] - mesh.NodePoints[B]).UnitVector();
		var aU = (mesh.NodePoints[A] - mesh.NodePoints[B]).UnitVector();
		var rCC = Math.Acos(vNUnit.Dot(cU));
		var rC = Math.Acos(vNUnit.Dot(aU));
		var rT = (angleCW / (angleCW + angleCCW)) * (rCC + rC);
		var delta = rT - rCC;
		var node = mesh.NodePoints[B] + vN.Rotate(delta);
		return node;
	}
}
