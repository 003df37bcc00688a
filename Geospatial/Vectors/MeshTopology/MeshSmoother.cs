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
	/// Moves a node by combining, over its live faces, pulls scaled against each face's target
	/// length. Area weighting makes large cells move nodes further.
	/// </summary>
	public class MeshScaledSmoother : OptimizeConstructed
	{
		public bool pushBoundaryNodes = true;
		public bool weightByArea = true;
		public double MoveTolerance = 0.00001;
		
		public MeshScaledSmoother(SlidingMesh mesh, IList<int> nodes = null) : base(mesh, nodes) { }

		public override bool ConstructedPoint(int nIdx, out double x, out double y)
		{
			// Move points based on the target face lengths
			x = 0; y = 0;
			int pointCount = 0;

			double meterToChange = 0;

			var point = mesh.NodePoints[nIdx];

			var hedges = mesh.NodeToHalfEdges(nIdx);

			double totalTargetLength = 0;
			
			foreach (var hedge in hedges)
			{
				var pointOther = mesh.NodePoints[mesh.HalfEdgeNodeForward(hedge)];
				var targetLength = mesh.FaceTargetLength[hedge.fIdx];
				if (targetLength < 0) // Face dies at intersection in conceptual mesh (or not created)
					continue;

				var changeVec = (pointOther - point);
				var currentLength = changeVec.Length;
					
				// For points along arcs, pull along arc, not away from it
				if (pushBoundaryNodes && mesh.FaceConstraints[hedge.fIdx] >= 0)
				{
					// On a constrained face, the vector points from the neighbour back to this
					// node with length target/current, so a short face pushes harder. Other faces
					// pull toward the neighbour by current/target. For example, current 2 and
					// target 4 give a push of 2 or a pull of 0.5.
					changeVec = -targetLength / (currentLength * currentLength) * changeVec;
				}
				else
					changeVec /= targetLength;

				if (weightByArea)
				{
					double averageArea = 0;
					
					// Make sure face is not a constraint, otherwise the area will be a linear feature
					//	and hence very small, causing the point to move almost not at all
					var faceIdx = hedge.fIdx;
					if (mesh.FaceConstraints[hedge.fIdx] >= 0) // If it is a constraint
					{
						faceIdx = -1;

						// Go through all edges until we find one that converges at the same point but is not a constraint
						foreach (var comparisonEdge in hedges)
						{
							// Eg. if one edge crosses the river and the other doesn't, use the one that doesn't to determine scale
							if (mesh.FaceConstraints[comparisonEdge.fIdx] < 0)
							{
								faceIdx = comparisonEdge.fIdx;
								break;
							}
						}

						// If realistically every edge is dead, just say this face is worthless for computing it's move
						if (faceIdx < 0)
						{
							return false;
						}
					}
					
					// A missing cell on one side is replaced by the other, so a boundary face
					// counts its single cell twice.
					var cells = mesh.FaceCells[faceIdx];
					int c1 = cells[0];
					int c2 = cells[1];
					if (c1 >= 0)
					{
						averageArea += mesh.CellSimpleArea(c1);
					}
					else
					{
						averageArea += mesh.CellSimpleArea(c2);
					}

					if (c2 >= 0)
					{
						averageArea += mesh.CellSimpleArea(c2);
					}
					else
					{
						averageArea += mesh.CellSimpleArea(c1);
					}
					
					// Area is squared in m^-2 so we only divide once
					averageArea /= currentLength;
					
					// Scaled by face length
					averageArea = Math.Max(averageArea, 0.01*targetLength);
					// The weight is the summed area per unit of current length, floored at 1% of
					// the target length.
					changeVec *= averageArea;

					meterToChange += averageArea;
				}
				else
				{
					meterToChange = 1;
				}

				totalTargetLength += targetLength;
				pointCount++;
				
				x = x + changeVec.DeltaX;
				y = y + changeVec.DeltaY;
			}

			if (pointCount == 0)
				return false;

			// Our move distance is the average move in meters amount all edges the point belongs
			double averageChange = (totalTargetLength / pointCount);

			// Our scaled move amount is said average distance, scaled by how much we will move the point total in
			//	meters. Our average move size should not exceed the tolerance
			x = point.X + 0.25 * x * averageChange / meterToChange;
			y = point.Y + 0.25 * y * averageChange / meterToChange;

			double distanceMoved = point.DistanceTo(new Point(x, y));
			// Moves below MoveTolerance × mean target length are dropped, and the node reports no
			// change. For example, a 50 m mean gives a 0.5 mm threshold.
			if (distanceMoved < MoveTolerance * averageChange)
			{
				x = point.X;
				y = point.Y;
				return false;
			}

			return true;
		}
	}
	
	/// <summary>
	/// Moves the node to the mean position of its neighbours across faces with a non-negative
	/// target length. Returns false when there are none.
	/// </summary>
	public class MeshSmoother : OptimizeConstructed
	{
		public MeshSmoother(SlidingMesh mesh, IList<int>? nodes = null) : base(mesh, nodes) { }

		public override bool ConstructedPoint(int nIdx, out double x, out double y)
		{
			// Move points towards other ajacent face points to simulate stretching
			x = 0; y = 0;
			int pointCount = 0;
			foreach (var hedge in mesh.NodeToHalfEdges(nIdx))
			{
				// Face dies at intersection in conceptual mesh (or not created)
				if (mesh.FaceTargetLength[hedge.fIdx] < 0)
					continue;

				var oppNode = mesh.HalfEdgeNodeForward(hedge);
				pointCount++;
				x = x + mesh.NodePoints[oppNode].X;
				y = y + mesh.NodePoints[oppNode].Y;
					
			}
			if (pointCount == 0)
				return false;
					
			x = x / pointCount;
			y = y / pointCount;
			return true;
		}
	}

	/// <summary>
	/// Moves a node a random fraction in [0, jitter) of the way toward one random neighbour. The
	/// fixed seed makes each instance repeat the same sequence.
	/// </summary>
	public class MeshUnsmoother : OptimizeConstructed
	{
		public double jitter = 0.25;
		Random random = new Random(37);
		
		public MeshUnsmoother(SlidingMesh mesh, IList<int>? nodes = null) : base(mesh, nodes) { }

		public override bool ConstructedPoint(int nIdx, out double x, out double y)
		{
			x = 0; y = 0;

			var adjacent = mesh.NodeToHalfEdges(nIdx);
			var idx = random.Next(adjacent.Count);
			var hedge = adjacent[idx];

			// Drawn before the target-length check, so every call takes two draws whether or not
			// it moves the node. A node with no half-edges throws at the index.
			var moveAmount = random.NextDouble() * jitter;

			if (mesh.FaceTargetLength[hedge.fIdx] < 0)
				return false;
			
			var oppNode = mesh.HalfEdgeNodeForward(hedge);
			x = moveAmount * mesh.NodePoints[oppNode].X + (1 - moveAmount) * mesh.NodePoints[nIdx].X;
			y = moveAmount * mesh.NodePoints[oppNode].Y + (1 - moveAmount) * mesh.NodePoints[nIdx].Y;

			return true;
		}
	}
}
