/*
 * Meets IRegionGenerator without producing output: Generate, GetRegionSizeFunction and CellCenters
 * each return null, while public fields hold a mesh, a conceptual mesh, a region index and child
 * cell indices.
 */
using System;
using System.Collections.Generic;

namespace Geospatial.Vectors.MeshTopology
{
	public class VoronoiRegion : IRegionGenerator
	{
		public SlidingMesh? result = null;
		public ConceptualMesh? cmesh = null;
		public int regionIdx;
		public List<int>? cmeshCellChildren = null;
		public SlidingMesh? Generate(Action<SlidingMesh>? Progress = null, Utility.Progress.ProgressReporter? reporter = null)
		{
			return null;
		}
		public ISizeFunction? GetRegionSizeFunction(bool secondary)
		{
			return null;
		}

		public virtual PointCollection? CellCenters()
		{
			return null; // no cell centers
		}
	}
}
