/*
 * Derives two size functions for a mesh cell from the scale values stored along its boundary arcs.
 * Each arc is walked into a closed SizeMesh ring, and each point's value goes into one of two
 * per-node lists, depending on which patch sides contain the arc's face. Each list is then wrapped
 * in a TinSizeFunction. The patch sides come from the transform itself when it is a
 * QuadTransformBase; otherwise they come from a new PatchCommon rotated to match the transform.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Geospatial.Transformers;
using Geospatial.Voronoi;

namespace Geospatial.Vectors.MeshTopology
{
	public class QuadSizeFunction
	{
		public static void InferSizeFunctions(ConceptualMesh cmesh, int cIdx, ISpatialTransformer transform,
			out ISizeFunction sizeNS, out ISizeFunction sizeEW, bool fromNodes = false)
		{
			InferSizeFunctions(cmesh, cIdx, transform, out sizeNS, out sizeEW, out SizeMesh sizeMesh, fromNodes);
		}

		public static void InferSizeFunctions(ConceptualMesh cmesh, int cIdx, ISpatialTransformer transform,
			out ISizeFunction sizeNS, out ISizeFunction sizeEW, out SizeMesh sizeMesh, bool fromNodes = false)
		{
			// NaN marks a node with no value yet, so it is ignored rather than spread, and a node
			// reached from two arcs keeps the smaller value.
			static float NanMin(float A, float B)
			{
				if (float.IsNaN(A))
					return B;
				else if (float.IsNaN(B))
					return A;
				return Math.Min(A, B);
			}

			PatchCommon pc;
			if (transform is QuadTransformBase qbt)
			{
				pc = qbt;
			}
			else
			{
				pc = new PatchCommon(cmesh, cIdx);
				pc.SetSides();
				PatchSide.RotateToMatchTransform(pc.Sides, transform);
			}

			sizeMesh = new SizeMesh();
			List<float> valuesNS = new List<float>();  // north - south lines - run east/west
			List<float> valuesEW = new List<float>();  // east - west lines - run north/south
			HashSet<int> lineRunsEW = new HashSet<int>();
			HashSet<int> lineRunsNS = new HashSet<int>();

			foreach (HalfEdge he in pc.Sides[2].OriginalPieces)
				lineRunsNS.Add(he.fIdx);
			foreach (HalfEdge he in pc.Sides[0].OriginalPieces)
				lineRunsNS.Add(he.fIdx);
			foreach (HalfEdge he in pc.Sides[1].OriginalPieces)
				lineRunsEW.Add(he.fIdx);
			foreach (HalfEdge he in pc.Sides[3].OriginalPieces)
				lineRunsEW.Add(he.fIdx);

			int nodeBackStart = -1;
			int nBack = cmesh.HalfEdgeNodeBack(cmesh.CellFaces[cIdx][0]);
			int nodeForward = -1;
			foreach (HalfEdge he in cmesh.CellFaces[cIdx])
			{
				Polyline canvas = cmesh.OrientedArcWithScale(he, fromNodes, fromNodes);
				for (int i = 0; i < canvas.Count; i++)
				{
					int node;
					// The first point of each later arc reuses the previous arc's last node, and a
					// final point returning to the cell's starting node reuses the first node
					// created, so the ring closes without duplicate nodes.
					if (i == canvas.Count - 1 && cmesh.HalfEdgeNodeForward(he) == nBack)
						node = nodeForward;
					else if (i > 0 || nodeBackStart < 0)
					{
						node = sizeMesh.AddNode(canvas[i]);
						valuesEW.Add(float.NaN);
						valuesNS.Add(float.NaN);
						if (nodeBackStart < 0)
							nodeForward = node;
					}
					else
						node = nodeBackStart;

					float sValue = (float)canvas.Z[i];
					if (float.IsFinite(sValue))
					{
						float skewMulti = 1.0f;
						if (pc.skewMethod == PatchSide.SkewMethod.ExtendSkewedFaces)
						{
							float theta = cmesh.FaceHalfArcAngle[he.fIdx][he.orient];
							// With ExtendSkewedFaces the value is scaled by the cosine of the
							// face's arc angle; for example, an angle of π/3 halves it.
							if (theta != 0.0f)
								skewMulti = (float)Math.Cos(theta);
						}

						if (lineRunsEW.Contains(he.fIdx))
						{
							valuesNS[node] = NanMin(valuesNS[node], skewMulti * sValue);
						}
						else if (lineRunsNS.Contains(he.fIdx))
						{
							valuesEW[node] = NanMin(valuesEW[node], skewMulti * sValue);
						}
					}

					if (i > 0)
						sizeMesh.AddFace(nodeBackStart, node);
					nodeBackStart = node;
				}
			}

			sizeMesh.NodeScale = valuesNS;
			sizeNS = new TinSizeFunction(sizeMesh, fillBias: 0.7);
			// Both functions are built on the same SizeMesh, whose NodeScale is left as valuesEW
			// on return.
			sizeMesh.NodeScale = valuesEW;
			sizeEW = new TinSizeFunction(sizeMesh, fillBias: 0.7);
		}
	}
}
