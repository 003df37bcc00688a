/*
 * Builds a SlidingMesh for one region; implementers without a size function inherit the null
 * default.
 */
using System;
using Utility.Progress;

namespace Geospatial.Vectors.MeshTopology;

public interface IRegionGenerator
{
	SlidingMesh Generate(Action<SlidingMesh>? Progress = null, ProgressReporter? reporter = null);

	public ISizeFunction? GetRegionSizeFunction(bool secondary)
	{
		return null;
	}
}
