/*
 * Generates a structured quad mesh for one patch. A grid with as many columns as south-side nodes
 * and as many rows as west-side nodes is laid on the unit square and mapped through the patch
 * transform. Target lengths and constraints are then set from both the unit and the mapped
 * coordinates, so SetSides must run before the transform and counts are taken.
 */
using System;
using System.Collections.Generic;

using Geospatial.Transformers;

namespace Geospatial.Vectors.MeshTopology
{
	public class QuadPatch : PatchCommon, IRegionGenerator
	{
		public QuadPatch(ConceptualMesh mesh, int cIdx) : base(mesh, cIdx) {}
		public SlidingMesh Generate(Action<SlidingMesh> Progress = null, Utility.Progress.ProgressReporter repoter = null)
		{
			result = new SlidingMesh();

			SetSides();
			transform = CreateTransform();

			int cols = fSouthNodes.Count;
			int rows = fWestNodes.Count;
			result.AddCartesian( cols, rows, new Point(0,0), new Point(1,1));
			List<Point> originalPoints = new List<Point>(result.NodePoints);
			result.Transform( transform, false);

			SetTargetLengths( result, originalPoints, transform, Sides);
			SetConstraints( result, Sides, originalPoints);

			return result;
		}
	}
}
