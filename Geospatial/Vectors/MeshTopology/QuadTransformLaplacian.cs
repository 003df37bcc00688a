using CommunityToolkit.HighPerformance;
using System.Text.Json;
using System.Text.Json.Serialization;
using Utility.Core;
using Geospatial.Transformers;

namespace Geospatial.Vectors.MeshTopology;

/// <summary>
/// Uses a Laplacian finite element solution to calculate xw,ye values at each triangle node. 
/// The xw,ye values for each triangle can be computed from this.
/// </summary>
public class QuadTransformLaplacian : QuadTransformBase,
	ISpatialTransformer {

	private LaplaceBCMethod laplaceBCMethod;

	public bool IsReversible => true;

	/// <summary>
	/// readonly with true, so node mode is SIMPLE_QUAD_LINEAR in this class.
	/// </summary>
	public readonly bool keepSmoothGeometry = true;
	public double numTinCellsAcross = 7.0;

	/// <summary>
	/// A triangulation of Unit minus ConceptualMesh.
	/// Each ConceptualFace in unit is meshed using a TrianglePaver.
	/// The point coordinates are assigned from the filled unit ConceptualMesh
	/// paths.
	/// </summary>
	public Tin tin { get; private set; }

	public enum LaplaceBCMethod {
		NoFlux = 0,
		LinearSouth = 1 << 0,
		LinearEast = 1 << 1,
		LinearNorth = 1 << 2,
		LinearWest = 1 << 3,
		Linear = LinearSouth | LinearEast | LinearNorth | LinearWest,
	}

	public void Transform(Memory<Point> points, Memory<Point> transformed) {
		// Each search starts from the previous triangle, so runs of nearby points are found
		// quickly.
		int lastIdx = 0;
		var pSpan = points.Span;
		var tSpan = transformed.Span;
		for (int i = 0; i < points.Length; i++) {
			int idx = lastIdx;
			tin.FindTriangleContainingZMPoint(pSpan[i], ref idx);
			// Transform maps unit (Z,M) to world XY and throws when a point is uncovered, whereas
			// ReverseTransform returns NaN.
			if (idx == -1) {
				throw new DynamicMeshException($"Quad transform failed for ({pSpan[i].X},{pSpan[i].Y}). Patch corners may be ambiguous.");
			}
			lastIdx = idx;
			var tri = tin.Triangle4D[idx];
			tri.ComputeXY(pSpan[i], out var xy, 1e-6);
			tSpan[i] = xy;
		}
	}

	public void ReverseTransform(Memory<Point> points, Memory<Point> transformed) {
		int lastIdx = 0;
		var pSpan = points.Span;
		var tSpan = transformed.Span;
		for (int i = 0; i < points.Length; i++) {
			int idx = lastIdx;
			tin.FindTriangleContainingPoint(pSpan[i], ref idx);
			if (idx == -1) {
				tSpan[i] = new Point(double.NaN, double.NaN);
			} else {
				lastIdx = idx;
				var tri = tin.Triangle4D[idx];
				tri.ComputeZ(pSpan[i], out var z);
				tri.ComputeM(pSpan[i], out var m);
				tSpan[i] = new Point(z, m);
			}
		}
	}

	public QuadTransformLaplacian(
		ConceptualMesh mesh,
		int cIdx,
		List<PatchSide> sides = null,
		PatchSide.SkewMethod skewMethod = PatchSide.SkewMethod.ExtendSkewedFaces
	) : base(mesh, cIdx, skewMethod) {
		BuildByLaplacian( sides);
	}

	public void BuildByLaplacian(
		List<PatchSide> sides
	) {
		if ( sides == null ) {
			SetSides();
			sides = this.Sides;
		} else {
			base._sides = sides;
		}

		var nodeMode = keepSmoothGeometry ? NodeMode.SIMPLE_QUAD_LINEAR : NodeMode.SIMPLE_QUAD;

		// Assumes the face has its orientation set to the quad long axis.
		// The size function will produce contours that align with sides.
		var localMesh = CloneLocalConceptualMesh(out var sizeFunction, sides, out var localSides, nodeMode, numTinCellsAcross);

		var tinMaker = new TrianglePaver(localMesh, 0) {
			sizeFunction = sizeFunction,
			expandMBR = 5.0
		};

		tinMaker.Generate();

		tin = tinMaker.DTin.Tin;

		var laplace = new TinLaplacian(tin);

		// Generate a -> w transform
		BuildAndSolveLaplacian(laplace, localMesh, localSides, out var xw, out var ye);

		// Z carries the WE solution and M the SN solution, and both transform directions read
		// them.
		tin.TrackZ(xw);
		tin.TrackM(ye);
		result = tinMaker.result;
	}

	static double AverageAngles180(double a, double b) {
		// Averages two undirected angles modulo pi by halving their difference, wrapped into
		// [-pi/2, pi/2). E.g. a=0 and b=0.2 give 0.1, while a=0 and b=pi give 0.
		return a + 0.5 * ((((b - a) + 2.5 * Math.PI) % Math.PI) - 0.5 * Math.PI);
	}

	void BuildAndSolveLaplacian(
		TinLaplacian laplace,
		ConceptualMesh localMesh,
		List<PatchSide> localSides,
		out double[] nodeValuesWE,
		out double[] nodeValuesSN
	) {
		var tin = laplace.Tin;

		nodeValuesWE = new double[tin.Count];
		nodeValuesSN = new double[tin.Count];
		Dictionary<int, double> gradsWE = null;
		Dictionary<int, double> gradsSN = null;
		// NaN marks a node with no fixed value.
		for (int i = 0; i < tin.Count; i++) {
			nodeValuesWE[i] = double.NaN;
			nodeValuesSN[i] = double.NaN;
		}

		// Set direchlet boundaries
		SetBoundaryCondition(3, nodeValuesWE, 0.0, 0.0, ref gradsWE);
		// Sides run 0 south, 1 east, 2 north, 3 west. WE is fixed at 0 on the west side and at 1
		// on the east side. Linear south and north run 0 to 1 and 1 to 0, matching a
		// counterclockwise node order.
		SetBoundaryCondition(1, nodeValuesWE, 1.0, 1.0, ref gradsWE);
		if ((laplaceBCMethod & LaplaceBCMethod.LinearSouth) > 0)
			SetBoundaryCondition(0, nodeValuesWE, 0.0, 1.0, ref gradsWE);
		else
			SetBoundaryCondition(0, nodeValuesWE, double.NaN, double.NaN, ref gradsWE);
		if ((laplaceBCMethod & LaplaceBCMethod.LinearNorth) > 0)
			SetBoundaryCondition(2, nodeValuesWE, 1.0, 0.0, ref gradsWE);
		else
			SetBoundaryCondition(2, nodeValuesWE, double.NaN, double.NaN, ref gradsWE);

		// SN is fixed at 0 on the south side and at 1 on the north side. West runs 1 to 0 because
		// it is traversed north to south.
		SetBoundaryCondition(0, nodeValuesSN, 0.0, 0.0, ref gradsSN);
		SetBoundaryCondition(2, nodeValuesSN, 1.0, 1.0, ref gradsSN);
		if ((laplaceBCMethod & LaplaceBCMethod.LinearWest) > 0)
			SetBoundaryCondition(3, nodeValuesSN, 1.0, 0.0, ref gradsSN);
		else
			SetBoundaryCondition(3, nodeValuesSN, double.NaN, double.NaN, ref gradsSN);
		if ((laplaceBCMethod & LaplaceBCMethod.LinearEast) > 0)
			SetBoundaryCondition(1, nodeValuesSN, 0.0, 1.0, ref gradsSN);
		else
			SetBoundaryCondition(1, nodeValuesSN, double.NaN, double.NaN, ref gradsSN);


		laplace.SolveLaplacian(nodeValuesWE, gradsWE);
		CheckNonDegeneracy(nodeValuesWE);

		laplace.SolveLaplacian(nodeValuesSN, gradsSN);
		CheckNonDegeneracy(nodeValuesSN);

		// Local functions

		void SetBoundaryCondition(
			int sideIdx,
			double[] values,
			double dirichletValueA,
			double dirichletValueB,
			ref Dictionary<int, double> gradients
		) {
			var side = localSides[sideIdx];
			int idx1 = 0;
			// Tolerance scales with the largest absolute coordinate; e.g. extents near 1e6 give
			// about 1e-9.
			var atolm = Math.Max(Math.Max(Math.Abs(tin.Extent.MinX), Math.Abs(tin.Extent.MaxX)), Math.Max(Math.Abs(tin.Extent.MinY), Math.Abs(tin.Extent.MaxY)));
			// Extra tolerance as the transform does not guarantee a square corner
			// at patch corners. So nodes at a boundary near a patch corner should
			// still find a containign triangle.
			var atol = atolm * 1e-15;

			// We're using both edge nodes.
			// If we're linearly distributing along the edges, we set the values here.
			// Else we set the corner value and set gradients for each side-node.
			var hedg = side.SidePieces[0];
			double orient = localMesh.FaceHalfArcAngle[hedg.fIdx][hedg.orient];
			// A NaN side with zero half-arc angle gets no condition at all.
			if (double.IsNaN(dirichletValueA) && orient == 0)
				return;
			Polyline edge = side.Nodes;
			// With zero half-arc angle, values are interpolated by arc length; e.g. L=10 and s=4
			// give 0.6*A+0.4*B. Otherwise interior nodes get gradient directions.
			if (orient == 0) {
				// We linearly interpolate between the edge corners
				var L = edge.Length;
				double s = 0;
				var p0 = edge[0];
				for (int j = 0; j < edge.Count; j++) {
					if (j > 0)
						s += p0.DistanceTo(p0 = edge[j]);
					var f = s / L;
					tin.FindTriangleCheckNearbyCorners(edge[j], atol, ref idx1, out var ii);
					values[ii] = (1.0 - f) * dirichletValueA + f * dirichletValueB;
				}
			} else {
				if (gradients == null) {
					gradients = new Dictionary<int, double>();
				}
				// On a Dirichlet side the gradient is turned a quarter turn from the tangent; on a
				// free side it follows the tangent.
				var newBC = double.IsNaN(dirichletValueA) ? 0 : Math.PI / 2;
				for (int j = 1; j < edge.Count - 1; j++) {
					tin.FindTriangleCheckNearbyCorners(edge[j], atol, ref idx1, out var ii);
					var seg = edge[j + 1] - edge[j - 1];
					var trgAngle = seg.MathBearing;
					var grad = trgAngle + newBC - orient;
					gradients[ii] = grad;
				}

				// One corner takes the Dirichlet value. The opposite corner gets the average of
				// this side's end direction and the adjacent side's, which is the next side when
				// the angle is positive and the previous side otherwise.
				if (double.IsFinite(dirichletValueA)) {
					// linear boundary condition will confuse at the ends,
					// so set those as dirichlet.
					// Find corners and infer other boundary arc angles
					if (orient > 0) {
						tin.FindTriangleCheckNearbyCorners(edge.First(), atol, ref idx1, out var ii);
						values[ii] = dirichletValueA;

						var eSeg = edge.Segments.Last();
						var gs = eSeg.Bearing + newBC - orient;

						var side2 = localSides[(sideIdx + 1) % 4];
						var hedg2 = side2.SidePieces[0];
						var orient2 = localMesh.FaceHalfArcAngle[hedg2.fIdx][hedg2.orient];

						var eSeg2 = side2.Nodes.Segments.First();
						var gd = eSeg2.Bearing + newBC + Math.PI / 2 - orient2;

						tin.FindTriangleCheckNearbyCorners(edge.Last(), atol, ref idx1, out var i4);
						gradients[i4] = AverageAngles180(gs, gd);

					} else {
						tin.FindTriangleCheckNearbyCorners(edge.Last(), atol, ref idx1, out var idx2e);
						values[idx2e] = dirichletValueA;

						var eSeg = edge.Segments.First();
						var gs = eSeg.Bearing + newBC - orient;

						var side2 = localSides[(sideIdx + 3) % 4];
						var hedg2 = side2.SidePieces.Last();
						var orient2 = localMesh.FaceHalfArcAngle[hedg2.fIdx][hedg2.orient];

						var eSeg2 = side2.Nodes.Segments.Last();
						var gd = eSeg2.Bearing + newBC - Math.PI / 2 - orient2;

						tin.FindTriangleCheckNearbyCorners(edge.First(), atol, ref idx1, out var i4);
						gradients[i4] = AverageAngles180(gs, gd);
					}
				}
				return;
			}
		}

		void CheckNonDegeneracy(
			double[] nodeValues
		) {
			var failedPatch = false;
			// Check for non-degenerecy
			for (int i = 0; i < tin.TriangleCount; i++) {
				var tri = tin.TriangleDefinition[i];
				var val0 = nodeValues[tri.p0];
				if (val0 == 0.0 || val0 == 1.0)
					continue;
				if (tri.IsDeleted)
					continue;
				var val1 = nodeValues[tri.p1];
				if (val0 != val1)
					continue;
				var val2 = nodeValues[tri.p2];
				if (val0 != val2)
					continue;
				{
					failedPatch = true;
					break;
				}
			}

			if (failedPatch)
			{
				throw new DynamicMeshException("Quad transform failed. Patch corners may be ambiguous.");
			}
		}
	}

	/// <summary>
	/// Dubugging function to store a localized conceptual mesh and patch boundaries
	/// to file in JSON.
	/// </summary>
	public void DumpToJson(string cmdFile = @"C:\Temp\cmd.json") {
		// File.Create overwrites any existing file.
		using (var fs = File.Create(cmdFile)) {
			var options = new JsonSerializerOptions {
				WriteIndented = true,
				NumberHandling = JsonNumberHandling.AllowNamedFloatingPointLiterals,
				Converters = { new TinJsonConverter() }
			};

			var commands = new List<object> {
			new List<object>{"SET", "dt_raw", tin},
			new List<object>{"PYTHON", @"
dt=json_to_mesh(dt_raw)
# generic contour plotting
for c in np.nonzero(dt.cells['state']==1)[0]:
    dt.delete_cell(c)
dt.delete_naked_edges()
# ad-hoc normalization of contours:
dZ = np.abs(dt.nodes['Z'][dt.edges['nodes'][:,0]] - dt.nodes['Z'][dt.edges['nodes'][:,1]]).mean()
dM = np.abs(dt.nodes['M'][dt.edges['nodes'][:,0]] - dt.nodes['M'][dt.edges['nodes'][:,1]]).mean()
fig,ax=plt.subplots(num=1,clear=1)
ax.set_adjustable('datalim')
dt.plot_edges(ax=ax,color='k',lw=0.5)
dt.contour_node_values( dt.nodes['Z'], np.linspace(0.0001,0.9999,int(100*dM/(dZ+dM))), colors='b')
dt.contour_node_values( dt.nodes['M'], np.linspace(0.0001,0.9999,int(100*dZ/(dZ+dM))), colors='orange')
ax.axis('equal')
"}
			};

			JsonSerializer.Serialize(fs, commands, options);
		}
	}

}
