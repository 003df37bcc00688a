/*
 * Builds a mapping between world space and the unit quad for one patch of a conceptual mesh by
 * smoothing, then hands both transform directions to a Coons patch transformer. The constructor
 * runs BuildBySmoothing at once, which clones a local mesh, generates a quad patch, smooths it,
 * writes the result back and stores the transformer.
 */
using Geospatial.Transformers;

namespace Geospatial.Vectors.MeshTopology;

/// <summary>
/// Uses mesh smoothing algorithm to generate a transform from world space to unit quad space 
/// and a reverse transformation.
/// </summary>
public class QuadTransformSmoothing : QuadTransformBase, ISpatialTransformer {
	ISpatialTransformer transformer;
	/// <summary>
	/// Reversibility is whatever the Coons patch reports.
	/// </summary>
	public bool IsReversible => transformer.IsReversible;

	public void Transform(Memory<Point> points, Memory<Point> transformed) {
		transformer.Transform(points, transformed);
	}

	public void ReverseTransform(Memory<Point> points, Memory<Point> transformed) {
		transformer.ReverseTransform(points, transformed);
	}

	public QuadTransformSmoothing(
		ConceptualMesh mesh,
		int cIdx,
		List<PatchSide> sides = null
	) : base(mesh, cIdx, PatchSide.SkewMethod.IgnoreSkew) {
		BuildBySmoothing(mesh, cIdx, sides);
	}

	public void BuildBySmoothing(
		ConceptualMesh mesh,
		int cIdx,
		List<PatchSide> sides
	) {
		// Sides derived here ignore skew, matching the skew method given to the base constructor.
		if ( sides == null ) {
			sides = PatchSide.FromConceptualMesh(mesh, cIdx, null, PatchSide.SkewMethod.IgnoreSkew);
		}
		var localMesh = CloneLocalConceptualMesh(out var sizeFunction, sides, out var localSides, NodeMode.SIMPLE_QUAD, 5.0);
		QuadPatch patch = new QuadPatch(localMesh, 0);
		patch.Generate();

		var smoother = new MeshSmoother(patch.result);
		smoother.Optimize(20);

		patch.result.UpdateConceptualMesh(localMesh);
		result = patch.result;
		// Built from the local sides in order 0 to 3, first their smooth curves, then their node
		// polylines.
		transformer = new UnitCoonsPatch(
			localSides[0].Smooth,
			localSides[1].Smooth,
			localSides[2].Smooth,
			localSides[3].Smooth,
			localSides[0].Nodes,
			localSides[1].Nodes,
			localSides[2].Nodes,
			localSides[3].Nodes
		);
	}
}
