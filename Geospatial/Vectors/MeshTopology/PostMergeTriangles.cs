/*
 * Runs the mesh's triangle merging over the index list returned by UnconstrainedFaces. It passes
 * the configured circumcenter threshold, a fixed 0.087 value and the reporter, which is replaced
 * by ProgressReporter.None() when null.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Geospatial.Vectors.MeshTopology
{
	public class PostMergeTriangles : MeshPostprocess
	{
		public double circumcenterThreshold = 0.15;
		public PostMergeTriangles(SlidingMesh mesh) : base(mesh) { }
		public PostMergeTriangles(SlidingMesh mesh, double circumcenterThreshold) : base(mesh) 
		{
			this.circumcenterThreshold = circumcenterThreshold;
		}

		public override void Apply(Utility.Progress.ProgressReporter reporter = null)
		{
			if (reporter == null)
				reporter = Utility.Progress.ProgressReporter.None();

			List<int> cIdxs = mesh.UnconstrainedFaces().ToList();
			mesh.MergeTriangles(cIdxs, false,circumcenterThreshold, 0.087, reporter);
		}
	}
}
