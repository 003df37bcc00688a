using Geospatial.Rasters;
using Microsoft.Extensions.Logging;
using Utility.Logging;

namespace Geospatial.Vectors;

/// <summary>
/// Builds a triangulated mesh in local coordinates shifted by ToNormalVector. Triangles refer to
/// their neighbours by index into _triangles, and -1 marks an edge on the outer boundary. Every
/// triangle is wound the same way, which the containment walk relies on.
/// </summary>
public class TinBuilder
{
	protected static readonly ILogger _logger = LogHelper.GetLogger(nameof(TinBuilder));

	readonly List<TriangleDefinition> _triangles = new();

	readonly PointCollection _points = new(false, false);
	Extent _extent;
	private RasterDefinition _lattice = RasterDefinition.NullRaster;

	/// <summary>
	/// Index of the first of the eight current outer points, stored in GetOffsets order. The
	/// lattice mode sets it to int.MinValue because a lattice never grows.
	/// </summary>
	int _boundaryPointStart;
	readonly double _magnetizationTolerance;
	/// <summary>
	/// Squared distances are compared against this value, so no square roots are needed.
	/// </summary>
	readonly double _magnetizationToleranceSquared;
	readonly Point _normalizeOrigin;

	/// <summary>
	/// Keyed by (smaller, larger) point index, so either direction of an edge finds the same entry.
	/// </summary>
	readonly Dictionary<(int, int), int> _edgeConstraints = new();
	readonly Vector _toNormal;
	int _lastT;

	public Extent ValidExtent => _extent;
	public Vector ToNormalVector => _toNormal;

	public TinBuilder(Point normalizeOrigin, double magnetizationTolerance)
	{
		_normalizeOrigin = normalizeOrigin;
		_magnetizationTolerance = magnetizationTolerance;
		_magnetizationToleranceSquared = magnetizationTolerance * magnetizationTolerance;
		_toNormal = new(-normalizeOrigin.X, -normalizeOrigin.Y);

		// Starts one unit across around the origin; EnsureIncludeInternal doubles it as data
		// arrives.
		_extent = Extent.CenteredOn(_normalizeOrigin.Translate(_toNormal), 1);

		Init();
	}

	public TinBuilder(RasterDefinition lattice, double magnetizationTolerance)
	{
		_magnetizationTolerance = magnetizationTolerance;
		_magnetizationToleranceSquared = magnetizationTolerance * magnetizationTolerance;
		_normalizeOrigin = lattice.Extent.Center;
		_toNormal = new(-_normalizeOrigin.X, -_normalizeOrigin.Y);
		// The lattice is shifted so its center lands on the origin, matching how input points are
		// normalized.
		lattice = lattice.Translate(_toNormal);
		_extent = lattice.Extent;

		InitLattice(lattice);
	}

	/// <summary>
	/// The eight outer points sit consecutively in AddBoundingPoints order: UL, UM, UR, MR, LR, LM,
	/// LL, ML. Both methods must keep the same order.
	/// </summary>
	static void GetOffsets(int global, out int ul, out int um, out int ur, out int mr, out int lr, out int lm, out int ll, out int ml)
	{
		ul = global;
		um = global + 1;
		ur = global + 2;
		mr = global + 3;
		lr = global + 4;
		lm = global + 5;
		ll = global + 6;
		ml = global + 7;
	}

	#region Init

	void Init()
	{
		// Create 9 points (1 center, 8 exterior) 

		_boundaryPointStart = 0; // Our boundary points will start at 0,
		// Boundary points go first, so they take indices 0..7 and the center takes 8.
		AddBoundingPoints(_extent);

		_points.Add(_extent.Center);
		int vIs = _points.Count - 1; // Tin center index

		// Neighbour slot i lies across edge p_i to p_(i+1). Fan triangle k therefore touches k-1
		// and k+1 (mod 8) at the center and has -1 on its outer edge.
		GetOffsets(_boundaryPointStart, out var UL, out var UM, out var UR, out var MR, out var LR, out var LM, out var LL, out var ML);

		// Beginning at the upper-left going successively clockwise
		_triangles.Add(new(UL, vIs, UM, 7, 1, -1)); // UL UM vIs
		_triangles.Add(new(UM, vIs, UR, 0, 2, -1)); // UM UR vIs
		_triangles.Add(new(UR, vIs, MR, 1, 3, -1)); // UR MR vIs
		_triangles.Add(new(MR, vIs, LR, 2, 4, -1)); // MR LR vIs
		_triangles.Add(new(LR, vIs, LM, 3, 5, -1)); // LR LM vIs
		_triangles.Add(new(LM, vIs, LL, 4, 6, -1)); // LM LL vIs
		_triangles.Add(new(LL, vIs, ML, 5, 7, -1)); // LL ML vIs
		_triangles.Add(new(ML, vIs, UL, 6, 0, -1)); // ML UL vIs
	}

	/// <summary>
	/// Each lattice cell owns four consecutive triangles starting at cellIndex*4, so the walk
	/// starts in the right cell. Without a lattice the walk starts at triangle 0.
	/// </summary>
	int ReasonableStartingTriangle(Point pt)
	{
		if (_lattice.IsNull())
			return 0;
		return _lattice.CellIndex(pt) * 4;
	}

	void InitLattice(RasterDefinition rdef)
	{
		_lattice = rdef;
		_extent = rdef.Extent;

		// Create all points
		_boundaryPointStart = int.MinValue;
		// Example: 2 rows by 3 cols gives 3*4 = 12 corner points plus 6 cell centers, 18 points in
		// all.
		var numVertices = (rdef.Rows + 1) * (rdef.Cols + 1);
		var lastOrIdx = numVertices + rdef.Rows * rdef.Cols;

		_points.Capacity = lastOrIdx;
		// Corners are stored row-major, top row first, then the centers. The center of a cell is
		// therefore at numVertices + cellIdx.
		for (int r = 0; r < rdef.Rows + 1; r++)
		{
			var y = rdef.CellMaxY(r);
			for (int c = 0; c < rdef.Cols + 1; c++)
			{
				var x = rdef.CellMinX(c);
				_points.Add(x, y);
			}
		}
		for (int r = 0; r < rdef.Rows; r++)
		{
			var y = rdef.CellCenterY(r);
			for (int c = 0; c < rdef.Cols; c++)
			{
				var x = rdef.CellCenterX(c);
				_points.Add(x, y);
			}
		}

		// Create all triangles
		for (int r = 0; r < rdef.Rows; r++)
		{
			for (int c = 0; c < rdef.Cols; c++)
			{
				// Each cell is split into four triangles around its center, stored at cellIdx*4 ..
				// cellIdx*4+3.
				var cellIdx = (r * rdef.Cols) + c;
				var cv = numVertices + cellIdx;

				// Begin at top vertex
				var v_ul = (r * (rdef.Cols + 1)) + c;						// ul x 
				var v_ur = (r * (rdef.Cols + 1)) + (c) + 1;					//       x ur
				var v_ll = ((r + 1) * (rdef.Cols + 1)) + c;					//       
				var v_lr = ((r + 1) * (rdef.Cols + 1)) + (c) + 1;			// ll        lr


				// Note that, within a cell, we start at the center-northern triangle

				var t_t = (cellIdx) * 4;
				var t_r = t_t + 1;
				var t_b = t_t + 2;
				var t_l = t_t + 3;

				// Neighbours across the cell border are: the cell above's triangle 2, the cell
				// below's triangle 0, the left cell's triangle 3 and the right cell's triangle 1.
				// On the lattice border the value is -1.
				var t_t_ot = r > 0 ? ((cellIdx - rdef.Cols) * 4 + 2) : -1;
				var t_r_ot = r < rdef.Rows - 1 ? ((cellIdx + rdef.Cols) * 4) : -1;
				var t_l_ot = c > 0 ? ((cellIdx - 1) * 4 + 3) : -1;
				var t_b_ot = c < rdef.Cols - 1 ? ((cellIdx + 1) * 4 + 1) : -1;

				// Neighbour slot i lies across edge p_i to p_(i+1). For example, t0's slot 1 (ur
				// to ul) is the cell's top edge.
				var t0 = new TriangleDefinition(cv, v_ur, v_ul, t_l, t_t_ot, t_r);
				var t1 = new TriangleDefinition(cv, v_ul, v_ll, t_t, t_l_ot, t_b);
				var t2 = new TriangleDefinition(cv, v_ll, v_lr, t_r, t_r_ot, t_l);
				var t3 = new TriangleDefinition(cv, v_lr, v_ur, t_b, t_b_ot, t_t);
				_triangles.Add(t0);
				_triangles.Add(t1);
				_triangles.Add(t2);
				_triangles.Add(t3);
			}
		}
	}

	/// <summary>
	/// The order must match GetOffsets, because the ring triangles address these points by offset.
	/// </summary>
	void AddBoundingPoints(Extent ext)
	{
		// Top-left
		// Top-right
		// Bottom-right
		// Bottom-left

		_points.Add(ext.UpperLeft);
		_points.Add(ext.UpperMidside);
		_points.Add(ext.UpperRight);
		_points.Add(ext.RightMidside);
		_points.Add(ext.LowerRight);
		_points.Add(ext.LowerMidside);
		_points.Add(ext.LowerLeft);
		_points.Add(ext.LeftMidside);
	}

	/// <summary>
	/// With deNormalize false the mesh stays in local coordinates centred on the origin.
	/// </summary>
	public Tin ToTin(bool deNormalize = true)
	{
		var tin = new Tin(_points, _triangles, true);
		if (deNormalize)
			tin.Translate(_toNormal.Reverse());

		return tin;
	}

	#endregion

	#region Grow Extent

	public void EnsureInclude(Extent ext)
		=> EnsureIncludeInternal(ext.Translate(_toNormal));

	/// <summary>
	/// A point becomes a square 2 * tolerance wide. A lattice cannot grow, so a point outside it
	/// throws.
	/// </summary>
	void EnsureIncludeInternal(Point pt)
	{
		/*
		 * Non Lattice
		 * The point is turned into a small extent, which is then tested for inclusion
		 */

		if (!_lattice.IsNull())
			if (_extent.Contains(pt))
				return;
			else
				throw new Exception("Cannot resize latticed grids.");

		EnsureIncludeInternal(Extent.CenteredOn(pt, _magnetizationTolerance * 2));
	}

	void EnsureIncludeInternal(Extent ext)
	{
		if (!_lattice.IsNull())
			if (_extent.Contains(ext))
				return;
			else
				throw new Exception("Cannot resize latticed grids.");

		// The target is padded so data lands strictly inside with a margin. For example, with
		// tolerance 0.5 an extent 4 wide becomes 6 wide.
		ext = ext.EnforceMinDimensions(_magnetizationTolerance, _magnetizationTolerance).RatioAroundCenter(1 + _magnetizationTolerance);

		// Each pass doubles the extent about the same center and rings the old boundary with 16
		// triangles. For example, reaching width 10 from width 1 takes four passes (2, 4, 8, 16).
		while (!_extent.Contains(ext))
		{
			// find 8 triangles on the boundary of the current extent
			var newExt = _extent.RatioAroundCenter(2);

			var lastBoundaryStart = _boundaryPointStart;
			var lastPointCount = _points.Count;
			var lastTriangleCount = _triangles.Count;

			GetOffsets(lastBoundaryStart, out var lastUL, out var lastUM, out var lastUR, out var lastMR, out var lastLR, out var lastLM, out var lastLL, out var lastML);
			GetOffsets(lastPointCount, out var newUL, out var newUM, out var newUR, out var newMR, out var newLR, out var newLM, out var newLL, out var newML);

			var tIdx = 0;

			// Each probe sits one tolerance inside the old boundary, capped at an eighth of the
			// width (half the depth of a boundary triangle there), at a quarter or three
			// quarters along a side. This finds the triangle owning that half of the outer edge.
			// Each walk starts from the previous result.
			var probeInset = Math.Min(_magnetizationTolerance, _extent.Width * 0.125);
			FindTriangleContainingPoint(new(_extent.Left + _extent.Width * 0.25, _extent.Top - probeInset), ref tIdx);
			var splitT_ul = tIdx;
			FindTriangleContainingPoint(new(_extent.Left + _extent.Width * 0.75, _extent.Top - probeInset), ref tIdx);
			var splitT_ur = tIdx;
			FindTriangleContainingPoint(new(_extent.Right - probeInset, _extent.Bottom + _extent.Height * 0.75), ref tIdx);
			var splitT_mr = tIdx;
			FindTriangleContainingPoint(new(_extent.Right - probeInset, _extent.Bottom + _extent.Height * 0.25), ref tIdx);
			var splitT_lr = tIdx;
			FindTriangleContainingPoint(new(_extent.Left + _extent.Width * 0.25, _extent.Bottom + probeInset), ref tIdx);
			var splitT_lm = tIdx;
			FindTriangleContainingPoint(new(_extent.Left + _extent.Width * 0.75, _extent.Bottom + probeInset), ref tIdx);
			var splitT_ll = tIdx;
			FindTriangleContainingPoint(new(_extent.Left + probeInset, _extent.Bottom + _extent.Height * 0.25), ref tIdx);
			var splitT_ml = tIdx;
			FindTriangleContainingPoint(new(_extent.Left + probeInset, _extent.Bottom + _extent.Height * 0.75), ref tIdx);
			var splitT_ur2 = tIdx;

			// Must run after lastPointCount is captured, so the new points take the indices
			// newUL..newML.
			AddBoundingPoints(newExt);

			// Create 16 new triangles ringing the old extent, beginning at the new upper-left corner
			_triangles.Add(new(newUL, lastUL, newUM, lastTriangleCount + 15, lastTriangleCount + 1, -1));
			_triangles.Add(new(newUM, lastUL, lastUM, lastTriangleCount + 0, splitT_ul, lastTriangleCount + 2));
			_triangles.Add(new(newUM, lastUM, lastUR, lastTriangleCount + 1, splitT_ur, lastTriangleCount + 3));
			_triangles.Add(new(newUM, lastUR, newUR, lastTriangleCount + 2, lastTriangleCount + 4, -1));
			_triangles.Add(new(newUR, lastUR, newMR, lastTriangleCount + 3, lastTriangleCount + 5, -1));
			_triangles.Add(new(newMR, lastUR, lastMR, lastTriangleCount + 4, splitT_mr, lastTriangleCount + 6));
			_triangles.Add(new(newMR, lastMR, lastLR, lastTriangleCount + 5, splitT_lr, lastTriangleCount + 7));
			_triangles.Add(new(newMR, lastLR, newLR, lastTriangleCount + 6, lastTriangleCount + 8, -1));
			_triangles.Add(new(newLR, lastLR, newLM, lastTriangleCount + 7, lastTriangleCount + 9, -1));
			_triangles.Add(new(newLM, lastLR, lastLM, lastTriangleCount + 8, splitT_ll, lastTriangleCount + 10));
			_triangles.Add(new(newLM, lastLM, lastLL, lastTriangleCount + 9, splitT_lm, lastTriangleCount + 11));
			_triangles.Add(new(newLM, lastLL, newLL, lastTriangleCount + 10, lastTriangleCount + 12, -1));
			_triangles.Add(new(newLL, lastLL, newML, lastTriangleCount + 11, lastTriangleCount + 13, -1));
			_triangles.Add(new(newML, lastLL, lastML, lastTriangleCount + 12, splitT_ml, lastTriangleCount + 14));
			_triangles.Add(new(newML, lastML, lastUL, lastTriangleCount + 13, splitT_ur2, lastTriangleCount + 15));
			_triangles.Add(new(newML, lastUL, newUL, lastTriangleCount + 14, lastTriangleCount + 0, -1));

			// The old outer triangles had -1 across the boundary; they now point to the ring
			// triangle sharing that edge.
			ReplaceBoundaryAT(_triangles, splitT_ul, lastTriangleCount + 1);
			ReplaceBoundaryAT(_triangles, splitT_ur, lastTriangleCount + 2);
			ReplaceBoundaryAT(_triangles, splitT_mr, lastTriangleCount + 5);
			ReplaceBoundaryAT(_triangles, splitT_lr, lastTriangleCount + 6);
			ReplaceBoundaryAT(_triangles, splitT_ll, lastTriangleCount + 9);
			ReplaceBoundaryAT(_triangles, splitT_lm, lastTriangleCount + 10);
			ReplaceBoundaryAT(_triangles, splitT_ml, lastTriangleCount + 13);
			ReplaceBoundaryAT(_triangles, splitT_ur2, lastTriangleCount + 14);

			static void ReplaceBoundaryAT(List<TriangleDefinition> tdefs, int tIdx, int newBoundaryIdx)
			{
				var td = tdefs[tIdx];
				td.ChangeAdjacentTriangle(-1, newBoundaryIdx);
				tdefs[tIdx] = td;
			}

			_extent = newExt;
			// The next growth pass rings these new outer points.
			_boundaryPointStart = lastPointCount;
		}

	}

	#endregion

	#region Magnetism Events

	void OnMagnetized(Point pt, int toPointIndex)
	{

	}

	void OnMagnetized(Point pt, Point toPoint, int edgePointA, int edgePointB)
	{

	}

	#endregion

	#region Build

	/// <summary>
	/// Inserts A, walks toward B splitting or snapping at each crossed edge, and records the final
	/// edge into B as constrained.
	/// </summary>
	public void BurnSegment(Segment seg)
	{
		// Be nice. If someone hands us a Segment with very near points. They're couple indistinguishable.
		// Thus, if the segment magnetizes down to a point, then we do NOT insert any new points.
		// Rather, we apply the established ptIdx to our Constraint Database,
		// and return

		seg = seg.Translate(_toNormal);
		EnsureIncludeInternal(seg.Extent);

		InsertPointInternal(seg.A, out var aPtIdx, out var startTriIdx);

		int tIdx = startTriIdx;
		// Each pass moves aPtIdx or splits an edge. It returns true once the current triangle
		// contains B.
		while (!BurnSegmentInternal_Continuation(ref tIdx, ref aPtIdx, seg.B)) { }

	}

	bool BurnSegmentInternal_Continuation(ref int tIdx, ref int aPtIdx, Point targetPoint)
	{
		// At this point:
		// - A has already been added to the mesh index

		var pt = _points[aPtIdx];
		var subSeg = new Segment(pt, targetPoint);
		// Probing one tolerance toward the target picks the triangle the segment leaves through,
		// rather than any triangle touching the start vertex.
		var nextTarget = subSeg.PointAtDistance(_magnetizationTolerance);

		FindTriangleContainingPoint(nextTarget, ref tIdx);

		// Check for intersections

		Triangle splitT = GetTriangleInternal(tIdx);

		if (splitT.Contains(targetPoint))
		{
			InsertPointInternal(targetPoint, out var ptIdx, out var newTriangleIdx);
			SetConstrainedEdge(aPtIdx, ptIdx, -1);
			return true;
		}

		// Triangle does NOT contain targetPoint. We need to step forwards to the opposite edge.

		var splitTd = _triangles[tIdx];
		// The segment must cross the edge opposite the current vertex.
		var oppP = splitTd.OppositeE012FromPoint(aPtIdx);

		var p0 = splitTd.Point(oppP);
		var p1 = splitTd.Point((oppP + 1) % 3);

		var splitSeg = new Segment(_points[p0], _points[p1]);
		var ptSeg = new Segment(pt, targetPoint);
		if (!splitSeg.Intersects(in ptSeg, out var x, out var y, out var xPct, out var xslopePct, 1e-6))
			throw new Exception("Triangulation error - Segments should intersect");

		// Snaps when the crossing is near an endpoint. The test scales the edge's squared length
		// by the squared crossing fraction and compares that to the squared tolerance. For example, a
		// length of 4 and xPct 0.05 give 0.04.
		var opp_Segment = splitSeg.LengthSquared;
		var x_Segment = opp_Segment * xPct * xPct;
		var minX = x_Segment;
		var maxX = opp_Segment * (1 - xPct) * (1 - xPct);
		if (minX < _magnetizationToleranceSquared)
		{
			// Intersection is near the edge's first point; continue from it
			aPtIdx = p0;
			return false;
		}
		else if (maxX < _magnetizationToleranceSquared)
		{
			// Intersection is near the edge's second point; continue from it
			aPtIdx = p1;
			return false;
		}
		else
		{
			// Split the opposite edge at the intersection
			ForceSplitEdge(tIdx, oppP, new(x, y), out _, out _);
			return false;
		}
	}

	void SetConstrainedEdge(int pA, int pB, int constraintId)
	{
		var pIs = pA > pB ? (pB, pA) : (pA, pB);
		// An edge already recorded keeps a single entry, holding the latest id.
		_edgeConstraints[pIs] = constraintId;
	}

	void EnforceEdge(int onTriIdx, int pA, int pB)
	{
		var td = _triangles[onTriIdx];
		var p0 = td.Point012ByGlobalIdx(pA);
		var p1 = td.Point012ByGlobalIdx(pB);
	}

	/// <summary>
	/// Splits edge e012Best of triIdx, and the triangle across it, into four triangles around pt.
	/// Two slots are reused and two are appended. The edge must have a neighbour: for a -1 entry
	/// the list indexer throws.
	/// </summary>
	void ForceSplitEdge(int triIdx, int e012Best, Point pt, out int pointIndex, out int adjacentTriIdx)
	{
		var splitT = _triangles[triIdx];

		var points014 = triIdx;
		var points123 = splitT.AdjacentTriangleIdx(e012Best);

		var points240 = _triangles.Count;
		var points341 = _triangles.Count + 1;

		var t123 = _triangles[points123];
		int O, P, E, e_adj_E, e_adj_OP;
		// E and O are the ends of the split edge and P is the opposite corner. The other two
		// neighbours are kept so they can be linked again.
		if (e012Best == 0)
		{
			P = splitT.p2;
			E = splitT.p0;
			O = splitT.p1;
			e_adj_E = splitT.at1;
			e_adj_OP = splitT.at2;
		}
		else if (e012Best == 1)
		{
			P = splitT.p0;
			E = splitT.p1;
			O = splitT.p2;
			e_adj_E = splitT.at2;
			e_adj_OP = splitT.at0;
		}
		else
		{
			P = splitT.p1;
			E = splitT.p2;
			O = splitT.p0;
			e_adj_E = splitT.at0;
			e_adj_OP = splitT.at1;
		}

		// Far corner of the neighbouring triangle.
		var rEP = t123.ThirdPoint(E, O);

		// Add the point to the point collection
		pointIndex = _points.Count;
		var adjOpposite_E = t123.AdjacentTriangleOppositePoint_GlobalIndex(E);
		var adjOpposite_O = t123.AdjacentTriangleOppositePoint_GlobalIndex(O);
		_points.Add(pt);

		// Define the four new triangles
		var t014a = new TriangleDefinition(pointIndex, O, P, points123, e_adj_E, points341);
		var t014b = new TriangleDefinition(pointIndex, rEP, O, points240, adjOpposite_E, points014);
		var t123a = new TriangleDefinition(pointIndex, E, rEP, points341, adjOpposite_O, points123);
		var t123b = new TriangleDefinition(pointIndex, P, E, points014, e_adj_OP, points240);

		// Insert the split triangles
		_triangles[points014] = t014a;
		_triangles[points123] = t014b;

		_triangles.Add(t123a);
		_triangles.Add(t123b);

		// Change orphaned triangle pointers for altered (reassigned) triangles to their new CCW/CW indices
		ChangeAtPointer(e_adj_OP, points014, points341);
		ChangeAtPointer(adjOpposite_O, points123, points240);

		adjacentTriIdx = points014; // or 123
	}

	void CastRayFromPoint(int startingPointIdx, Point destinationPoint, int candidateTriIdx)
	{
		var pt = _points[startingPointIdx];
		var td = _triangles[candidateTriIdx];
		var toReq = pt.To(destinationPoint);
		var scaledPt = pt.Translate(toReq.ScaleTo(_magnetizationTolerance));
	}

	#endregion

	#region Points

	public void InsertPoint(Point pt)
	{
		pt = pt.Translate(_toNormal);

		EnsureIncludeInternal(pt);
		InsertPointInternal(pt, out var _, out var _);
	}

	/// <summary>
	/// Order matters. Within tolerance of a vertex, that vertex is reused. Otherwise, within
	/// tolerance of an edge, the point snaps onto it and the edge is split. Otherwise the triangle
	/// is split into three. pointIndex is the resulting vertex.
	/// </summary>
	void InsertPointInternal(Point pt, out int pointIndex, out int adjacentTriIdx)
	{
		var stTriIdx = ReasonableStartingTriangle(pt);

		FindTriangleContainingPoint(pt, ref stTriIdx);

		var td = _triangles[stTriIdx];
		var a = _points[td.p0];
		var dSq = a.DistanceSquaredTo(pt);
		if (dSq <= _magnetizationToleranceSquared)
		{
			pointIndex = td.p0;
			adjacentTriIdx = stTriIdx;
			return;
		}


		var b = _points[td.p1];
		dSq = b.DistanceSquaredTo(pt);
		if (dSq <= _magnetizationToleranceSquared)
		{
			pointIndex = td.p1;
			adjacentTriIdx = stTriIdx;
			return;
		}

		var c = _points[td.p2];
		dSq = c.DistanceSquaredTo(pt);
		if (dSq <= _magnetizationToleranceSquared)
		{
			pointIndex = td.p2;
			adjacentTriIdx = stTriIdx;
			return;
		}

		var s0 = new Segment(a, b);
		var s1 = new Segment(b, c);
		var s2 = new Segment(c, a);

		// An edge on the outer boundary has no neighbour to split with, so it does not attract.
		var isCloseTo0 = s0.CloseTo(pt, _magnetizationTolerance, out var cSeg0, out var t, out _) && td.at0 >= 0;
		var isCloseTo1 = s1.CloseTo(pt, _magnetizationTolerance, out var cSeg1, out var u, out _) && td.at1 >= 0;
		var isCloseTo2 = s2.CloseTo(pt, _magnetizationTolerance, out var cSeg2, out var v, out _) && td.at2 >= 0;

		// We're not near any edge, therefore, we can split the triangle into 3x
		if (!isCloseTo0 && !isCloseTo1 && !isCloseTo2)
		{
			pointIndex = _points.Count;
			_points.Add(pt);         // Add new point first (not adding new triangles yet)

			var stTriIdx_cw_adj = stTriIdx;
			var qt0 = _triangles.Count;
			var qt1 = _triangles.Count + 1;

			var cwAdj = td.at0;
			var a0 = td.at1;
			var a2 = td.at2;

			var pA = td.p0;
			var pB = td.p1;
			var pC = td.p2;
			// nt0 reuses stTriIdx, so its outer neighbour cwAdj still points correctly. nt1 and
			// nt2 are appended at qt0 and qt1, so their outer neighbours must be re-pointed.
			var nt0 = new TriangleDefinition(pointIndex, pA, pB, qt1, cwAdj, qt0);
			var nt1 = new TriangleDefinition(pointIndex, pB, pC, stTriIdx_cw_adj, a0, qt1);
			var nt2 = new TriangleDefinition(pointIndex, pC, pA, qt0, a2, stTriIdx_cw_adj);

			_triangles[stTriIdx] = nt0;
			_triangles.Add(nt1);
			_triangles.Add(nt2);


			ChangeAtPointer(a0, stTriIdx, qt0);
			ChangeAtPointer(a2, stTriIdx, qt1);

			adjacentTriIdx = stTriIdx_cw_adj; // Could be any of the 3

			return;
		}

		// We need to split just a single edge. Magnetize to the nearest edge
		int magnetizeCase; // { 0 = S0, 1 = S1, 2 = S2 }
		Point magnetizationTarget;
		if (isCloseTo0 && !isCloseTo1 && !isCloseTo2)
		{
			magnetizeCase = 0;
			magnetizationTarget = cSeg0;
		}
		else if (isCloseTo1 && !isCloseTo0 && !isCloseTo2)
		{
			magnetizeCase = 1;
			magnetizationTarget = cSeg1;
		}
		else if (isCloseTo2 && !isCloseTo0 && !isCloseTo1)
		{
			magnetizeCase = 2;
			magnetizationTarget = cSeg2;
		}
		else
		{
			// Find which segment the point is closest to (using cSeg0, cSeg1, cSeg2)
			var d0 = isCloseTo0 ? pt.DistanceSquaredTo(cSeg0) : double.MaxValue;
			var d1 = isCloseTo1 ? pt.DistanceSquaredTo(cSeg1) : double.MaxValue;
			var d2 = isCloseTo2 ? pt.DistanceSquaredTo(cSeg2) : double.MaxValue;
			magnetizeCase = d0 <= d1 ? (d0 <= d2 ? 0 : 2) : (d1 <= d2 ? 1 : 2);
			if (magnetizeCase == 0)
				magnetizationTarget = cSeg0;
			else if (magnetizeCase == 1)
				magnetizationTarget = cSeg1;
			else
				magnetizationTarget = cSeg2;
		}
		pt = magnetizationTarget;

		ForceSplitEdge(stTriIdx, magnetizeCase, pt, out pointIndex, out adjacentTriIdx);
	}

	void ChangeAtPointer(int forTriangle, int fromTri, int toTri)
	{
		// A negative index is the outer boundary, so there is nothing to update.
		if (forTriangle < 0)
			return;
		var td = _triangles[forTriangle];
		td.ChangeAdjacentTriangle(fromTri, toTri);
		_triangles[forTriangle] = td;
	}

	int FindTriangleContainingPoint(Point point)
	{
		FindTriangleContainingPoint(point, ref _lastT);
		return _lastT;
	}

	/// <summary>
	/// Steps across the edge with the most negative cross product, and stops once all three are
	/// &gt;= 0; a point on an edge counts as inside. An out-of-range start resets to 0. If no
	/// triangle is found after _triangles.Count steps, t becomes -1.
	/// </summary>
	void FindTriangleContainingPoint(Point point, ref int t)
	{
		if (t < 0 || t > _triangles.Count - 1)
			t = 0;

		var attempts = 0;
		var lastT = -1;

		while (t != -1 && attempts != _triangles.Count)
		{
			var td = _triangles[t];
			var s0s = Vector.CrossProduct(_points[td.p0], _points[td.p1], point);
			var s1s = Vector.CrossProduct(_points[td.p1], _points[td.p2], point);
			var s2s = Vector.CrossProduct(_points[td.p2], _points[td.p0], point);

			int lowestIdx = 0;
			double stest = 0;
			Utility.MathHelpers.Min3Index(s0s, s1s, s2s, ref lowestIdx, ref stest);
			if (stest >= 0)
				return;

			var nextT = td.AdjacentTriangleIdx(lowestIdx);

			// When the walk bounces back, the point lies on the shared edge. Taking the lower
			// index keeps the result deterministic.
			if (lastT == nextT)
			{
				t = Math.Min(nextT, t);
				return;
			}

			lastT = t;
			t = nextT;
			attempts++;
		}

		// either
		// 1) the point is outside our extent (that's a bug)
		// 2) the triangle map contains a bug

		t = -1;
	}

	Triangle GetTriangleInternal(int index)
	{
		var tdef = _triangles[index];
		return new Triangle(_points[tdef.p0], _points[tdef.p1], _points[tdef.p2]);
	}

	#endregion
}
