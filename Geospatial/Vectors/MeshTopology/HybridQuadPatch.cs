/*
 * Meshes one four-sided region as structured quad blocks stitched together. Generate fixes the
 * order of work: SetSides, then CreateTransform, then ChooseRowColCounts. ChooseRowColCounts turns
 * side node counts, or size functions, into bands along each unit axis, each band with its own
 * node count. GenerateAndSplice builds one Cartesian block per row and column band in unit space,
 * maps it through the transform, and stitches blocks into strips and strips together. Skewed sides
 * then get wedge meshes merged in, and regions with islands or breaklines are clipped and
 * refilled; result, transform and the size functions are fields shared by these steps.
 */
using System;
using System.Linq;
using System.Diagnostics;
using System.Collections.Generic;
using Geospatial.Vectors.Topology;
using Geospatial.Transformers;

namespace Geospatial.Vectors.MeshTopology;

public class HybridQuadPatch : PatchCommon, IRegionGenerator
{

	/// <summary>
	/// A band start along one unit axis: fraction is where it begins and count is the node count
	/// used across it. fractionalCount is the unrounded count, or count itself when given as zero
	/// or less, and localLength is the sampled line length or -1.
	/// </summary>
	[DebuggerDisplay("Div(count={count} at fraction={fraction})")]
	public readonly struct DivCount
	{
		public readonly double fraction;
		public readonly int count;
		public readonly double fractionalCount;
		public readonly double localLength;
		/// <summary>
		/// Both copies keep the old fractionalCount, so it can differ from count after filtering.
		/// </summary>
		public DivCount ReplaceCount(int newCount) {
			return new DivCount(fraction, newCount, fractionalCount, localLength);
		}
		public DivCount IncrCount(int increment) {
			return new DivCount(fraction, count + increment, fractionalCount, localLength);
		}
		public DivCount(double fraction, int count, double fractionalCount=-1, double localLength=-1)
		{
			this.fraction = fraction;
			this.count = count;
			if (fractionalCount > 0)
				this.fractionalCount = fractionalCount;
			else
				this.fractionalCount = count;
			this.localLength = localLength;
		}
	}

	/// <summary>
	/// A run of null side pieces: the non-null half-edges on either side of it, how many pieces it
	/// spans, the cell half-edges that bridge it and, once traced, the joined node string with its
	/// nearest end nodes in the result.
	/// </summary>
	private struct ExtendedChunk
	{
		public List<HalfEdge> arcs;
		public HalfEdge precedingHE;
		public HalfEdge followingHE;
		public int extendedCount;
		public Polyline nodeString;
		public int resultStartNode;
		public int resultStopNode;
		public ExtendedChunk()
		{
			nodeString = null;
			resultStartNode = 0;
			resultStopNode = 0;
			arcs = [];
			precedingHE = HalfEdge.NullHalfEdge;
			followingHE = HalfEdge.NullHalfEdge;
			extendedCount = 0;
		}
	}

	/// <summary>
	/// At 1.0 or more, counts are interpolated from side node counts; below that, size functions
	/// set them, and this is also the relative threshold in FilterTransitions, which is skipped at
	/// 0 or less.
	/// </summary>
	public double sizeTolerance = 1.0;

	public HybridQuadPatch(ConceptualMesh mesh, int cIdx) : base(mesh, cIdx)
	{
		var MD = mesh.CellRegionMetadata[cIdx];
		// A negative MultipointPrecision selects the Coons transform, and its sign is then
		// flipped.
		if (!MD.IsNull() && MD.MultipointPrecision < 0) {
			MD.MultipointPrecision = - MD.MultipointPrecision;
			transformMethod = TransformMethod.COONS;
		}
	}

	public SlidingMesh Generate(Action<SlidingMesh> Progress = null, Utility.Progress.ProgressReporter reporter = null)
	{
		reporter ??= Utility.Progress.ProgressReporter.None();
		result = new SlidingMesh();
		skewMethod = PatchSide.SkewMethod.TrimSkewedFaces;
		SetSides();
		reporter.ReportProgress(10);
		transform = CreateTransform();
		ChooseRowColCounts(Sides, transform, out var rowsPerU, out var columnsPerV);
		Progress?.Invoke(result);
		reporter.ReportProgress(20);

		GenerateAndSplice(result, rowsPerU, columnsPerV, transform, Sides, Progress);

		// A wedge is built only for sides with a nonzero original skew angle, and it is merged
		// with tolerance 0.001.
		for (int n = 0; n < 4; n++) {
			if (Sides[n].originalSkewAngle != 0) {
				var wedge = GenerateWedgeHybrid(n, result.constraints);
				result.MergeMesh(wedge, 0.001);
			}
		}

		Progress?.Invoke(result);
		reporter.ReportProgress(50);

		result.CheckMesh(out var errors);

		var islands = cmesh.CellIslandCells(regionIdx);
		var breaklines = cmesh.CellBreaklines(regionIdx);
		if (islands.Count > 0 || breaklines.Count > 0) {
			result.ClipToBoundary(cmesh, regionIdx, SlidingMesh.ClipMode.RaggedWithScale);
			result.ClipByScaleAndClearance(cmesh, regionIdx, 0.3, 0.66);
			result.AddNodeArcsWithConstraints(cmesh, regionIdx);
			result.FillGaps(null);
		}

		reporter.ReportProgress(100);
		result.transform = this.pointTransform;
		return result;
	}

	/// <summary>
	/// Each pair of consecutive row entries forms a strip and, within it, each pair of column
	/// entries forms a block whose node grid is snapped from the fractions. Blocks are stitched
	/// along axis 0 and strip summaries along axis 1; the block points, gathered before
	/// transforming, then feed target lengths and constraints.
	/// </summary>
	private void GenerateAndSplice(SlidingMesh mesh, List<DivCount> rowsPerU, List<DivCount> columnsPerV, ISpatialTransformer localTransform, List<PatchSide> sides, Action<SlidingMesh> Progress) {
		var overlayNodeIndices = new List<int>();
		var overlayPoints = new List<Point>();
		var nswe = new List<int[,]>();
		List<int[,]> previousStrip = null;

		for (int u = 0; u < rowsPerU.Count - 1; u++) {
			// Fraction is the fractional axis-aligned coordinate position for the divisions
			double lowerFrac = rowsPerU[u].fraction;
			double upperFrac = rowsPerU[u+1].fraction;
			int lowerDiv = rowsPerU[u].count; // *before* snapping
			List<int[,]> strip = new();

			// Column entry the next block starts from; it advances only past a band that produced
			// y area, so an empty band's span is taken up by the next block.
			int vDiv = 0;
			for (int v = 0; v < columnsPerV.Count - 1; v++) {
				// For these purposes, u is along columns (x) and v is along rows (y)
				double lowerVFrac = columnsPerV[vDiv].fraction;
				double upperVFrac = columnsPerV[v + 1].fraction;
				int lowerUDiv = columnsPerV[v].count;  // *before* snapping
				// A strip's x range comes from the row fractions but its x spacing from column
				// band v's count, and y works the other way round.
				var xDiv = lowerUDiv - 1;
				var yDiv = lowerDiv - 1;
				// Snapping keeps neighbouring strips from sharing indices: with xDiv 4, fractions
				// 0 to 0.5 give indices 0 to 1 (ceil 2 minus 1), and 0.5 to 1.01 give 2 to 4,
				// since any fraction at or over 1 runs to the last index.
				int lowerUSnap = (int)Math.Ceiling(lowerFrac * xDiv);
				int lowerVSnap = (int)Math.Ceiling(lowerVFrac * yDiv);
				int upperU = upperFrac >= 1.0 ? xDiv : (int)Math.Ceiling(upperFrac * xDiv) - 1;
				int upperV = upperVFrac >= 1.0 ? yDiv : (int)Math.Ceiling(upperVFrac * yDiv) - 1;
				// Empty placeholders keep strip positions equal to column indices, which the
				// previousStrip[v] lookup relies on.
				if (1 + upperV - lowerVSnap < 1) {
					// No area, don't generate
					int[,] dms = new int[0,0];
					strip.Add(dms);
					continue;
				} else {
					vDiv = v + 1;  // so next column starts at our upper row
				}
				// With no x range, the last row of the same block in the previous strip stands in
				// as a one-row mapping; if that block was empty, the copy has no entries and is
				// skipped like any other empty mapping.
				if (1 + upperU - lowerUSnap < 1) {
					// No area, don't generate
					// Use the previous ones, if there were previous ones, or none.
					if (previousStrip != null) {
						int[,] prev = new int[1,previousStrip[v].GetLength(1)];
						for (int uu = 0; uu < prev.GetLength(1); uu++) {
							var pss = previousStrip[v];
							prev[0, uu] = pss[pss.GetLength(0) - 1, uu];
						}
						strip.Add(prev);					
					} else {
						int[,] dms = new int[0,0];
						strip.Add(dms);
					}
				} else {
					var nextCorners = new Point[2];
					if (yDiv == 0) {
						nextCorners[0].Y = 0.5;
						nextCorners[1].Y = 0.5;
					} else {
						nextCorners[0].Y = ((double)lowerVSnap) / yDiv;
						nextCorners[1].Y = ((double)upperV) / yDiv;
					}
					if (xDiv == 0) {
						nextCorners[0].X = 0.5;
						nextCorners[1].X = 0.5;
					} else {
						nextCorners[0].X = ((double)lowerUSnap) / xDiv;
						nextCorners[1].X = ((double)upperU) / xDiv;
					}
					var dm = mesh.AddCartesian(
						1 + upperU - lowerUSnap,
						1 + upperV - lowerVSnap,
						nextCorners[0],
						nextCorners[1]);
					// Mappings hold nodes at even indices, so a side of length L has (L+1)/2 nodes
					// and ct is the block's node count: a 5 by 3 mapping gives 6*4/4 = 6, the last
					// six NodePoints.
					var ct = (dm.GetLength(0) + 1) * (dm.GetLength(1) + 1) / 4;
					overlayPoints.AddRange(mesh.NodePoints.TakeLast(ct));
					strip.Add(dm);
					mesh.TransformSelected(localTransform, dm);
					Progress?.Invoke(mesh);
				}
			}
			// Sew them together along i
			var snippets = StitchQuadStrip(mesh, strip, 0, overlayNodeIndices);
			nswe.Add(snippets);
			Progress?.Invoke(mesh);
			previousStrip = strip;
		}

		StitchQuadStrip(mesh, nswe, 1, overlayNodeIndices);
		SetTargetLengths(mesh, overlayPoints, localTransform, sides);
		SetConstraints(mesh, sides, overlayPoints);
	}

	/// <summary>
	/// True beyond 45 degrees of original skew; GenerateWedgeHybrid then uses the full original
	/// side as the wedge's adjacent or opposite side and a trimmed copy as the side itself, rather
	/// than the reverse.
	/// </summary>
	public static bool SkewMatchesAdjacent(ConceptualMesh cmesh, List<PatchSide> sides, int sIdx)
	{
		return (Math.Abs(sides[sIdx].originalSkewAngle) > Math.PI / 4.0);   // This is TrimSkewedFaces specific
	}

	/// <summary>
	/// Builds a Coons patch between a skewed side's current nodes, reversed, and its original
	/// nodes, closed by the piece trimmed from the previous side's end or the next side's start.
	/// Sides go in the order skewSide, trimOpposite, thisSide, trimAdjacent. Returns null when
	/// neither neighbour was trimmed there.
	/// </summary>
	private SlidingMesh? GenerateWedgeHybrid(int sIdx, VirtualConstraints constraints)
	{
		var skewSide = new PatchSide(cmesh);
		skewSide.Nodes = Sides[sIdx].Nodes.Clone();
		skewSide.Smooth = Sides[sIdx].Smooth.Clone();
		skewSide.Nodes.Reverse();
		skewSide.Smooth.Reverse();

		PatchSide trimOpposite, trimAdjacent;
		var thisSide = new PatchSide(Sides[sIdx]);
		thisSide.Nodes = Sides[sIdx].OriginalNodes;
		thisSide.Smooth = Sides[sIdx].OriginalSmooth;
		thisSide.prefixTrimmed = thisSide.suffixTrimmed = 0;
		var prev = Sides[(sIdx + 3) % 4];
		var next = Sides[(sIdx + 1) % 4];

		if (prev.suffixTrimmed > 0) {
			trimOpposite = new PatchSide(prev);
			// The trimmed tail plus the node before it: with 10 original nodes and suffixTrimmed
			// 3, i is 6 and nodes 6 to 9 are taken.
			var i = prev.OriginalNodes.Count - 1 - prev.suffixTrimmed;
			trimOpposite.Nodes = new Polyline(prev.OriginalNodes.GetRange(i, prev.suffixTrimmed + 1));
			trimOpposite.Smooth = new Polyline(trimOpposite.Nodes);
			trimOpposite.prefixTrimmed = i;
			trimOpposite.suffixTrimmed = 0;

			if (SkewMatchesAdjacent(cmesh, Sides, sIdx)) {
				trimAdjacent = thisSide;
				thisSide = new PatchSide(trimAdjacent);
				thisSide.TrimEnd(0);
			} else {
				trimAdjacent = new PatchSide(thisSide);
				trimAdjacent.TrimStart(trimAdjacent.Nodes.Count - 1);
			}
		} else if (next.prefixTrimmed > 0) {
			trimAdjacent = new PatchSide(next);
			trimAdjacent.Nodes = new Polyline(next.OriginalNodes.GetRange(0, next.prefixTrimmed + 1));
			trimAdjacent.Smooth = new Polyline(trimAdjacent.Nodes);
			trimAdjacent.prefixTrimmed = 0;
			trimAdjacent.suffixTrimmed = next.prefixTrimmed + 1;

			if (SkewMatchesAdjacent(cmesh, Sides, sIdx)) {
				trimOpposite = thisSide;
				thisSide = new PatchSide(trimOpposite);
				thisSide.TrimStart(thisSide.Nodes.Count - 1);
			} else {
				trimOpposite = new PatchSide(thisSide);
				trimOpposite.TrimEnd(0);
			}
		} else {
			return null;
		}
		var ordered = new List<PatchSide> { skewSide, trimOpposite, thisSide, trimAdjacent };
		var localTransform = new UnitCoonsPatch(ordered);

		ChooseDivCounts(ordered[0].Nodes, ordered[2].Nodes, out var c1);
		ChooseDivCounts(ordered[3].Nodes, ordered[1].Nodes, out var c2);
		var m = new SlidingMesh();
		m.constraints = constraints;
		GenerateAndSplice(m, c2, c1, localTransform, ordered, null);
		return m;
	}

	/// <summary>
	/// Spaces count points evenly from unitStart to unitStop and maps them through transform; count
	/// 5 gives fractions 0, 0.25, 0.5, 0.75 and 1, and count 1 yields only unitStop.
	/// </summary>
	public Polyline SynthesizeNodes(ISpatialTransformer transform, Point unitStart, Point unitStop, int count)
	{
		var unitPts = new Point[count];
		var diff = unitStop - unitStart;
		for (int i = 1; i < count - 1; i++) {
			var f = i / (count - 1.0);
			unitPts[i] = unitStart + diff * f;
		}
		unitPts[0] = unitStart;
		unitPts[count - 1] = unitStop;
		var nn = transform.Transform(unitPts);
		return new Polyline(nn);
	}

	/// <summary>
	/// For each extended run, joins its arcs' node strings and finds the result nodes nearest both
	/// ends, then clips the result against all the joined strings. It re-adds each arc as a
	/// constrained edge, using a map from the runs' end nodes to the nodes found before clipping,
	/// and fills gaps. Throws DynamicMeshException when an end has no nearby node.
	/// </summary>
	private void TrimExtendedSides(ConceptualMesh cmesh, int regionIdx, SlidingMesh result, List<PatchSide> extendedSides)
	{
		List<ExtendedChunk>? extendedGroups = null;
		FindExtendedSides(cmesh, regionIdx, ref extendedGroups, extendedSides);
		if (extendedGroups == null) return;
		var ci = result.CellIndex();
		var arcs = new List<Polyline>();
		for (int gi = 0; gi < extendedGroups.Count; gi++) {
			var eg = extendedGroups[gi];
			var arc = new Polyline();
			foreach (var he in eg.arcs) {
				// Consecutive strings share an end node, so that node is dropped before appending;
				// orient 0 appends in stored order, otherwise the string is reversed.
				if (arc.Count > 0)
					arc.RemoveAt(arc.Count - 1);
				var ss = cmesh.FaceNodeString[he.fIdx];
				if (he.orient == 0)
					arc.AddRange(ss);
				else
					arc.AddRangeReverse(ss);
			}
			arc.Reverse();
			eg.nodeString = arc;
			arcs.Add(arc);
			var startNode = result.FindNearestNodeByContainingCell(arc.First(), ci);   // searches cells for node, nearby to eg.arcs.First()
			if (startNode < 0)
				throw new DynamicMeshException("Skew edge failed to find node");
			eg.resultStartNode = startNode;
			startNode = result.FindNearestNodeByContainingCell(arc.Last(), ci);         // searches cells for node, nearby to eg.arcs.Last()
			if (startNode < 0)
				throw new DynamicMeshException("Skew edge failed to find node");
			eg.resultStopNode = startNode;
			// ExtendedChunk is a struct, so the copy must be stored back for the next loop to see
			// the node indices.
			extendedGroups[gi] = eg;
		}
		result.ClipToPolylinesRagged(arcs, true, false, ci);
		var allArcNodes = new Dictionary<int, int>();
		foreach (var eg in extendedGroups) {
			var precedingNode = cmesh.HalfEdgeNodeForward(eg.arcs.Last());
			var followingNode = cmesh.HalfEdgeNodeBack(eg.arcs.First());
			allArcNodes[precedingNode] = eg.resultStartNode;
			allArcNodes[followingNode] = eg.resultStopNode;
			foreach (var he in eg.arcs) {
				result.AddArcWithConstraint(cmesh, he.fIdx, allArcNodes);                               // searches nodes at exact points, post clip
			}
		}
		result.FillGaps(null);
	}

	/// <summary>
	/// Scans the pieces of all extended sides in order, treating null pieces as extended runs and
	/// recording the non-null pieces before and after each run. The scan is cyclic: a run still
	/// open at the end merges into a first run that began at the very first piece. Each group's
	/// arcs are then the cell half-edges strictly between its two bounding half-edges, and groups
	/// stays null when there is no run.
	/// </summary>
	private void FindExtendedSides(ConceptualMesh cmesh, int regionIdx, ref List<ExtendedChunk>? groups, List<PatchSide> extendedSides)
	{
		var cur = new ExtendedChunk();
		var prev = HalfEdge.NullHalfEdge;
		foreach (var side in extendedSides) {
			foreach (var she in side.SidePieces) {
				if (she.IsNull()) {
					if (cur.extendedCount == 0) {
						cur.precedingHE = prev;
					}
					cur.extendedCount++;
				} else {
					if (cur.extendedCount > 0) {
						cur.followingHE = she;
						groups ??= new();
						groups.Add(cur);
						cur = new ExtendedChunk();
					}
					prev = she;
				}
			}
		}
		if (cur.extendedCount == 0 && groups == null)
			return;
		if (cur.extendedCount > 0) {
			if (groups != null && groups[0].precedingHE.IsNull()) {
				var first = groups[0];
				first.precedingHE = cur.precedingHE;
				first.extendedCount += cur.extendedCount;
				groups[0] = first;
			} else {
				cur.followingHE = extendedSides[0].SidePieces[0];
				groups ??= [];
				groups.Add(cur);
			}
		} else {
			if (groups[0].precedingHE.IsNull()) {
				var first = groups[0];
				first.precedingHE = prev;
				groups[0] = first;
			}
		}
		for (int gi = 0; gi < (groups.Count); gi++) {
			cur = groups[gi];
			var precedingEdgeIndex = cmesh.CellFaces[regionIdx].IndexOf(cur.precedingHE);
			var curFaceHalfEdges = cmesh.CellFaces[regionIdx];
			// Goes at most one lap forward from the preceding half-edge, stopping before
			// followingHE; cur is a copy, but its arcs list is the same object as the one in
			// groups[gi].
			for (int nextIndex = curFaceHalfEdges.Count; nextIndex > 0; nextIndex--) {
				precedingEdgeIndex = (precedingEdgeIndex + 1) % curFaceHalfEdges.Count;
				if (curFaceHalfEdges[precedingEdgeIndex] == cur.followingHE)
					break;
				cur.arcs.Add(curFaceHalfEdges[precedingEdgeIndex]);
			}
		}
	}

	/// <summary>
	/// Below tolerance 1.0 the size functions are inferred if either is missing, and the steps
	/// across are the integer mean of the other pair's node counts, so 11 and 14 give 12.
	/// </summary>
	public void ChooseRowColCounts(List<PatchSide> sides, ISpatialTransformer localTransform, out List<DivCount> rowsPerU, out List<DivCount> columnsPerV)
	{
		if (this.sizeTolerance >= 1.0) {
			ChooseDivCounts(sides[0].Nodes, sides[2].Nodes, out columnsPerV);  // along X
			ChooseDivCounts(sides[3].Nodes, sides[1].Nodes, out rowsPerU);  // along Y
		} else {
			if (this.sizeFunctionNS == null || this.sizeFunctionEW == null) {
				QuadSizeFunction.InferSizeFunctions(cmesh, regionIdx, transform, out sizeFunctionNS, out sizeFunctionEW, true);
			}
			var nominalStepsAcrossU = (sides[3].Nodes.Count + sides[1].Nodes.Count) / 2;     // across "U"
			ChooseDivCountsByScale(sides[0].Nodes, sides[2].Nodes, sizeFunctionEW, nominalStepsAcrossU, true, out columnsPerV, sizeTolerance);  // along X
			var nominalStepsAcrossV = (sides[0].Nodes.Count + sides[2].Nodes.Count) / 2;     // across "V"
			ChooseDivCountsByScale(sides[3].Nodes, sides[1].Nodes, sizeFunctionNS, nominalStepsAcrossV, false, out rowsPerU, sizeTolerance);  // along Y
		}
	}

	/// <summary>
	/// Adds one division for each node count between the two ends, at even fractions: 5 and 8 nodes
	/// give (0,5), (0.25,6), (0.5,7), (0.75,8), then the closing (1.01,8), which reads as at or
	/// past 1 so the last band runs to the edge.
	/// </summary>
	public void ChooseDivCounts(Polyline fA, Polyline fB, out List<DivCount> divCounts)
	{
		divCounts = new() { new DivCount(0, fA.Count) };
		var dif = fB.Count - fA.Count;
		var bigp = 1;
		if (dif < 0) {
			bigp = -1;
			dif *= -1;
		}
		for (int i = 1; i <= dif; i++) {
			divCounts.Add(new DivCount(i / (dif + 1.0), fA.Count + bigp * i));
		}
		const double eps3 = 1e-6;
		// A one-node start is narrowed to a 1e-6 sliver by a two-node entry right after it,
		// replacing one already there, so 1 and 3 nodes give (0,1), (1e-6,2), (2/3,3); a one-node
		// end is moved to 1 minus 1e-6.
		if (divCounts[0].count == 1) {
			var d = new DivCount(eps3, 2);
			if (divCounts[1].count == 2) {
				divCounts[1] = d;
			} else {
				divCounts.Insert(1, d);
			}
		} else if (divCounts.Last().count == 1) {
			divCounts[divCounts.Count - 1] = new DivCount(1.0 - eps3, 1);
		}
		divCounts.Add(new(1.01, fB.Count));
	}


	/// <summary>
	/// Samples nominalStepsAcross lines across the patch, each made of stepsAlong unit points
	/// mapped through transform, and asks the discretizer how many nodes each line needs;
	/// isXAligned picks which unit coordinate varies along a line. Counts stay at least 2 and
	/// fractional counts at least 1.51. The first entry is pinned to fA.Count and the last two to
	/// fB.Count.
	/// </summary>
	public void ChooseDivCountsByScale(Polyline fA, Polyline fB, ISizeFunction sizeFunction, int nominalStepsAcross, bool isXAligned,
		out List<DivCount> divCounts, double filterStrength)
	{
		var stepsAlong = Math.Max(fA.Count, fB.Count);
		var discretizer = new DiscretizeLine(sizeFunction, false);
		var fractionalDivCounts = new List<DivCount>();
		// Pass 1: compute fractional count for all rows/columns
		for (int i = 0; i < nominalStepsAcross; i++) {
			var iUnit = i / (nominalStepsAcross - 1.0); // place it at fraction i
			var alongPoints = new Polyline();
			for (int j = 0; j < stepsAlong; j++) {
				var jUnit = j / (stepsAlong - 1.0);  // spans length i
				Point uv;
				if (isXAligned) {      // U is along Y (vertical), V is along X (horizontal)
					uv = new(jUnit, iUnit);
				} else {               // U is along X (horizontal), V is along Y (vertical)
					uv = new(iUnit, jUnit);
				}
				var xy = this.transform.Transform(uv);
				alongPoints.Add(xy);
			}
			var lenThisRow = discretizer.FractionalCount(alongPoints);
			fractionalDivCounts.Add(new(iUnit, Math.Max(2, (int)Math.Round(lenThisRow)), Math.Max(1.51, lenThisRow), alongPoints.Length));
		}
		fractionalDivCounts[0] = fractionalDivCounts[0].ReplaceCount(fA.Count);
		fractionalDivCounts[fractionalDivCounts.Count - 1] = new(1.01, fB.Count);
		if (fractionalDivCounts.Count > 2)
			fractionalDivCounts[fractionalDivCounts.Count - 2] = fractionalDivCounts[fractionalDivCounts.Count - 2].ReplaceCount(fB.Count);

		// Pass 2: Filter fractional count transitions
		if (this.sizeTolerance > 0)
			FilterTransitions(fractionalDivCounts, this.sizeTolerance);

		// Pass 3: Merge rows/columns (and cleanup synthetic widths)
		divCounts = [];
		// Runs of equal counts become one band: counts 4, 4, 5, 5, 6 keep the first, third and
		// last entries.
		for (int i = 0; i < fractionalDivCounts.Count; i++) {
			if (i == 0 || i >= fractionalDivCounts.Count - 1) {
				divCounts.Add(fractionalDivCounts[i]);
			} else if (fractionalDivCounts[i].count != fractionalDivCounts[i-1].count) {
				divCounts.Add(fractionalDivCounts[i]);
			}
		}
	}

	/// <summary>
	/// Smooths the interior entries, index 1 through Count minus 3, over 1001 passes that swap two
	/// buffers. An entry takes its neighbours' average when that is nearer its original
	/// fractionalCount than its current value is, or within scaleFilter of it in relative terms.
	/// The first entry and the last two stay at their integer counts in both buffers, so swapping
	/// keeps them fixed. Results round to at least 2.
	/// </summary>
	public void FilterTransitions(List<DivCount> divCounts, double scaleFilter)
	{
		var maxPasses = 1000;
		var fractCounts = new double[divCounts.Count];
		var outFractCounts = new double[divCounts.Count];
		for (int i = 0; i < divCounts.Count; i++) {
			double count;
			if (i >= 1 && i < divCounts.Count - 2) {
				count = divCounts[i].fractionalCount;
			} else {
				count = divCounts[i].count;   // start/end counts stay anchored
			}
			fractCounts[i] = count;
			outFractCounts[i] = count;
		}
		for (; maxPasses >= 0; maxPasses--) {
			for (int i = 1; i < divCounts.Count - 2; i++) {
				var ave = 0.5 * (fractCounts[i-1] + fractCounts[i+1]);
				var oldDev = Math.Abs(divCounts[i].fractionalCount / fractCounts[i] - 1.0);
				var aveDev = Math.Abs(divCounts[i].fractionalCount / ave - 1.0);
				// With scaleFilter 0.2, an original of 10 and neighbours 9 and 12, the average
				// 10.5 deviates by 0.05, so it is taken.
				if (aveDev < oldDev || aveDev < scaleFilter) {
					outFractCounts[i] = ave;
				} else {
					outFractCounts[i] = fractCounts[i];
				}
			}
			// prepare for next pass
			var temp = outFractCounts;
			outFractCounts = fractCounts;
			fractCounts = temp;
		}
		// Modify the cells to include the adjusted count
		for (int i = 1; i < divCounts.Count - 2; i++) {
			divCounts[i] = divCounts[i].ReplaceCount(Math.Max(2,(int)Math.Round(fractCounts[i])));
		}
	}

	/// <summary>
	/// Joins consecutive non-empty mappings through their even-index nodes: for axis 0, the last
	/// column of one to the first column of the next; for axis 1, last row to first row. The
	/// returned summary is 3 wide across the axis; its outer lines hold the first and last node
	/// rows (axis 0) or columns (axis 1) of all mappings end to end, and the rest stays 0.
	/// </summary>
	public int[,] StitchQuadStrip(DynamicMesh mesh, List<int[,]> stripMappings, int axis, List<int>? newFaces = null)
	{
		var issueErrors = true;
		var stitchNearest = true;

		var count = 0;
		var i = 0;
		while (stripMappings[i].Length == 0 && i < stripMappings.Count - 1) {   // skip any leading empty mappings
			i++;
		}
		var prev = stripMappings[i];
		// Each mapping adds (L+1)/2 nodes: lengths 5 and 3 give 3 + 2 = 5 nodes and a summary
		// length of 9.
		count = (1 + prev.GetLength(1 - axis)) / 2;
		i++;
		for (; i < stripMappings.Count; i++) {
			var m = stripMappings[i];
			if (m.Length == 0) continue;   // skip empty mappings (they won't cause stitching)
			List<int>? northNodes = new(), southNodes = new();
			if (axis == 1) {
				for (int k = 0; k < prev.GetLength(axis); k += 2) {
					northNodes.Add(prev[prev.GetLength(1 - axis) - 1, k]);
				}
				for (int k = 0; k < m.GetLength(axis); k += 2) {
					southNodes.Add(m[0, k]);
				}
			}
			else if (axis == 0) {
				for (int k = 0; k < prev.GetLength(axis); k += 2) {
					northNodes.Add(prev[k, prev.GetLength(1 - axis) - 1]);
				}
				for (int k = 0; k < m.GetLength(axis); k += 2) {
					southNodes.Add(m[k, 0]);
				}
			}
			else {
				throw new Exception("Bad value for axis");
			}
			count += (1 + m.GetLength(1 - axis)) / 2;
			if (axis == 1) {  // this is the main axis of growth, just connects i-j arrays
				if (stitchNearest) {
					mesh.StitchNodeStringsNearest(northNodes, southNodes, newFaces, issueErrors);
				} else {
					mesh.StitchNodeStringsMixed(northNodes, southNodes, newFaces);
				}
			} else {
				if (stitchNearest) {
					mesh.StitchNodeStringsNearest(southNodes, northNodes, newFaces, issueErrors);
				} else {
					mesh.StitchNodeStringsMixed(southNodes, northNodes, newFaces);
				}
			}
			prev = m;
		}
		int[,] snippets;
		if (axis == 0) {
			snippets = new int[3, 2 * count - 1];
		} else {
			snippets = new int[2 * count - 1, 3];
		}
		int n = 0;
		foreach (var it in stripMappings) {
			if (it.Length == 0) continue;   // skip empty mappings (they won't cause stitching)
			for (i = 0; i < it.GetLength(1 - axis); i += 2) {
				if (axis == 0) {
					snippets[0, n] = it[0, i];
					snippets[2, n] = it[it.GetLength(axis) - 1, i];
				}
				else {
					snippets[n, 0] = it[i, 0];
					snippets[n, 2] = it[i, it.GetLength(axis) - 1];
				}
				n += 2;
			}
		}
		return snippets;
	}

	public ISpatialTransformer CreateScaledTransform()
	{
		return new QuadTransformBySizeFunction(fSouthNodes, fNorthNodes, sizeFunctionEW,
			fWestNodes, fEastNodes, sizeFunctionNS, transform);
	}

	/// <summary>
	/// NS sets the rows (sides 3 and 1) and EW the columns (sides 0 and 2); both are inferred
	/// together.
	/// </summary>
	public ISizeFunction? sizeFunctionNS, sizeFunctionEW;

	/// <summary>
	/// Repeats Generate's setup, replacing result and transform, then infers and caches both size
	/// functions; secondary returns NS, otherwise EW.
	/// </summary>
	public ISizeFunction GetRegionSizeFunction(bool secondary, bool fromNodes)
	{
		result = new SlidingMesh();
		SetSides();
		transform = CreateTransform();
		QuadSizeFunction.InferSizeFunctions(cmesh, regionIdx, transform, out sizeFunctionNS, out sizeFunctionEW, fromNodes);
		if (secondary)
			return sizeFunctionNS;
		return sizeFunctionEW;
	}

	/// <summary>
	/// Implements IRegionGenerator's member, so interface callers get this instead of the null
	/// default; it infers from nodes.
	/// </summary>
	public ISizeFunction GetRegionSizeFunction(bool secondary)
	{
		return GetRegionSizeFunction(secondary, true);
	}

	public ISpatialTransformer pointTransform => transform;   // row-column/area transform appropriate for offset point lookups
}
