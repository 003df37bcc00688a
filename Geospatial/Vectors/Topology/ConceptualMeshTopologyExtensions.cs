/*
 * Runs topology completion, then flags every quad-patch region whose outer ring has fewer than
 * four arcs, adding an error message and setting the result to false.
 */
using Geospatial.Vectors.MeshTopology;
using Utility.Logging;

namespace Geospatial.Vectors.Topology;

public static class ConceptualMeshTopologyExtensions
{
	/// <summary>
	/// Completes the topology, then verifies that every quad patch region has at least four arcs.
	/// </summary>
	public static OperationResult CompleteAsConceptualMesh(
		this Topology topology,
		TopologyBuilderParams buildParams = null,
		TopologyBuildDiagnostics diagnostics = null)
	{
		var result = topology.Complete(buildParams, diagnostics, false);
		if (!result.Result)
			return result;

		// FreezeOne and ThawOne bracket the region scan; an exception inside the loop would skip
		// ThawOne.
		topology.FreezeOne();
		for (int i = 0; i < topology.RegionControlPoints.Count; i++)
		{
			// Control points that fall in no completed region are skipped. Several control points
			// in one region each add their own message.
			if(topology.TryGetControlPointContainingRegion(i, out var completedRegionIdx))
			{
				if (topology.GetRegionData(completedRegionIdx).PatchType == PatchType.Quad)
				{
					if (topology.CompletedRegions[completedRegionIdx].OuterRing.Arcs.Count < 4)
					{
						result.AddMessage(MessageCodes.QuadPatchLessThanFourArcs.Create(completedRegionIdx));
						// The loop keeps going after a failure, so every short quad region is
						// reported.
						result.Result = false;
					}
				}	
			}
		}
		topology.ThawOne();

		return result;
	}

	public static class MessageCodes
	{
		public static readonly Topology.TopologyMessageClass QuadPatchLessThanFourArcs
			= new("ConceptualMeshTopology_QuadPatchLessThanFourArcs", MessageSeverity.Error, Topology.RegionCompletionSeverity.Ineffectual,
				"Region {RegionIndex} is a quad patch, but does not have enough arcs. It needs at least 4.");
	}
}
