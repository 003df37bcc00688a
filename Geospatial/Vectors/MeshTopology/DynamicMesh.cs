using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;
using Geospatial.DataStructures;
using Geospatial.Transformers;

namespace Geospatial.Vectors.MeshTopology;

/// <summary>
/// An editable polygon mesh kept as nodes, faces and cells, walked through half edges.
/// <para>
/// A face joins FaceNodes[f].A to FaceNodes[f].B. Its half edge with orient 0 runs A to B and has
/// FaceCells[f].A on its left; orient 1 runs B to A and has FaceCells[f].B on its left. A cell lists
/// its half edges counter-clockwise (CellFaces), each with the cell on its left, so the head of one
/// is the tail of the next. -1 marks "no cell" (outside the mesh). Deleting an element keeps its
/// slot and flags it, so indices stay valid; derived classes keep their own per-element lists in
/// step through the virtual Add/Delete methods.
/// </para>
/// </summary>
public partial class DynamicMesh
{
	public List<Point> NodePoints = new();
	public List<bool> NodeDeleted = new();
	public List<Duple<int>> FaceNodes = new();
	public List<Duple<int>> FaceCells = new();
	public List<bool> FaceDeleted = new();
	public List<List<HalfEdge>> CellFaces = new();
	public List<bool> CellDeleted = new();

	/// <summary>The faces touching each node (deleted faces are removed from these lists).</summary>
	protected List<List<int>> _nodeFaces = new();

	public int NodeCount => NodePoints.Count;
	public int FaceCount => FaceNodes.Count;
	public int CellCount => CellFaces.Count;

	public DynamicMesh() { }

	/// <summary>A deep copy of the topology and geometry of another mesh.</summary>
	public DynamicMesh(DynamicMesh other)
	{
		NodePoints = new List<Point>(other.NodePoints);
		NodeDeleted = new List<bool>(other.NodeDeleted);
		FaceNodes = new List<Duple<int>>(other.FaceNodes);
		FaceCells = new List<Duple<int>>(other.FaceCells);
		FaceDeleted = new List<bool>(other.FaceDeleted);
		CellFaces = other.CellFaces.Select(c => new List<HalfEdge>(c)).ToList();
		CellDeleted = new List<bool>(other.CellDeleted);
		_nodeFaces = other._nodeFaces.Select(l => new List<int>(l)).ToList();
	}

	#region Adding and deleting
	public virtual int AddNode(Point point)
	{
		NodePoints.Add(point);
		NodeDeleted.Add(false);
		_nodeFaces.Add(new List<int>());
		return NodePoints.Count - 1;
	}

	/// <summary>Adds a face from nodeA to nodeB; a cell index below 0 (the default) means no cell on that side.</summary>
	public virtual int AddFace(int nodeA, int nodeB, int cellA = -99, int cellB = -99)
	{
		FaceNodes.Add(new Duple<int>(nodeA, nodeB));
		FaceCells.Add(new Duple<int>(cellA < 0 ? -1 : cellA, cellB < 0 ? -1 : cellB));
		FaceDeleted.Add(false);
		int fIdx = FaceNodes.Count - 1;
		_nodeFaces[nodeA].Add(fIdx);
		if (nodeB != nodeA) _nodeFaces[nodeB].Add(fIdx);
		return fIdx;
	}

	public virtual int AddCell()
	{
		CellFaces.Add(new List<HalfEdge>());
		CellDeleted.Add(false);
		return CellFaces.Count - 1;
	}

	/// <summary>Adds a cell bounded by the half edges, in order, putting it on the left of each.</summary>
	public int AddCell(List<HalfEdge> halfEdges)
	{
		int c = AddCell();
		foreach (var he in halfEdges) CellAddFace(c, he.fIdx, he.orient);
		return c;
	}

	/// <summary>Flags the node deleted; its faces must already be gone (see DeleteNodeCascade).</summary>
	public virtual void DeleteNode(int nIdx)
	{
		NodeDeleted[nIdx] = true;
	}

	/// <summary>
	/// Flags the face deleted and takes it off its nodes. With checkCells the half edges are also
	/// taken out of the cells on either side.
	/// </summary>
	public virtual void DeleteFace(int fIdx, bool checkCells = true)
	{
		var nodes = FaceNodes[fIdx];
		_nodeFaces[nodes.A].Remove(fIdx);
		_nodeFaces[nodes.B].Remove(fIdx);
		if (checkCells)
		{
			var cells = FaceCells[fIdx];
			if (cells.A >= 0) CellFaces[cells.A].RemoveAll(h => h.fIdx == fIdx);
			if (cells.B >= 0) CellFaces[cells.B].RemoveAll(h => h.fIdx == fIdx);
			FaceCells[fIdx] = new Duple<int>(-1, -1);
		}
		FaceDeleted[fIdx] = true;
	}

	/// <summary>Flags the cell deleted and clears it from the faces around it.</summary>
	public virtual void DeleteCell(int cIdx)
	{
		foreach (var he in CellFaces[cIdx])
			if (HalfEdgeToCell(he) == cIdx) SetFaceCell(he, -1);
		CellFaces[cIdx].Clear();
		CellDeleted[cIdx] = true;
	}

	/// <summary>As DeleteCell, adding the cell's half edges, now without a cell, to exposed.</summary>
	public void DeleteCell(int cIdx, ICollection<HalfEdge> exposed)
	{
		foreach (var he in CellFaces[cIdx])
			if (HalfEdgeToCell(he) == cIdx) exposed?.Add(he);
		DeleteCell(cIdx);
	}

	/// <summary>
	/// Deletes a face with the cells on either side of it (they no longer close), then any node
	/// left without faces; the half edges those cells leave exposed are added to removed.
	/// </summary>
	public void DeleteFaceCascade(int fIdx, ICollection<HalfEdge> removed = null)
	{
		var nodes = FaceNodes[fIdx];
		var cells = FaceCells[fIdx];
		if (cells.A >= 0 && !CellDeleted[cells.A]) DeleteCell(cells.A, removed);
		if (cells.B >= 0 && !CellDeleted[cells.B]) DeleteCell(cells.B, removed);
		removed?.Remove(new HalfEdge(fIdx, 0));
		removed?.Remove(new HalfEdge(fIdx, 1));
		DeleteFace(fIdx);
		if (!NodeDeleted[nodes.A] && NodeDegree(nodes.A) == 0) DeleteNode(nodes.A);
		if (nodes.B != nodes.A && !NodeDeleted[nodes.B] && NodeDegree(nodes.B) == 0) DeleteNode(nodes.B);
	}

	public void DeleteFaceCascade(int fIdx, ICollection<int> removedFaces)
	{
		removedFaces?.Add(fIdx);
		DeleteFaceCascade(fIdx, (ICollection<HalfEdge>)null);
	}

	public void DeleteNodeCascade(int nIdx) => DeleteNodeCascade(nIdx, out _);

	/// <summary>Deletes a node with every face touching it and the cells those faces bounded.</summary>
	public void DeleteNodeCascade(int nIdx, out List<int> deletedFaces)
	{
		deletedFaces = new List<int>(_nodeFaces[nIdx]);
		foreach (int f in deletedFaces)
		{
			var cells = FaceCells[f];
			if (cells.A >= 0 && !CellDeleted[cells.A]) DeleteCell(cells.A);
			if (cells.B >= 0 && !CellDeleted[cells.B]) DeleteCell(cells.B);
		}
		foreach (int f in deletedFaces) DeleteFace(f);
		DeleteNode(nIdx);
	}

	/// <summary>Deletes every node that no face uses.</summary>
	public void DeleteNakedNodes()
	{
		for (int n = 0; n < NodeCount; n++)
			if (!NodeDeleted[n] && _nodeFaces[n].Count == 0) DeleteNode(n);
	}

	/// <summary>Deletes those of the face's two nodes that no face uses any more.</summary>
	public void DeleteNakedNodes(Duple<int> nodes)
	{
		if (!NodeDeleted[nodes.A] && _nodeFaces[nodes.A].Count == 0) DeleteNode(nodes.A);
		if (!NodeDeleted[nodes.B] && _nodeFaces[nodes.B].Count == 0) DeleteNode(nodes.B);
	}
	#endregion

	#region Iterating
	public IEnumerable<int> NodeIterator() { for (int n = 0; n < NodeCount; n++) if (!NodeDeleted[n]) yield return n; }
	public IEnumerable<int> FaceIterator() { for (int f = 0; f < FaceCount; f++) if (!FaceDeleted[f]) yield return f; }
	public IEnumerable<int> CellIterator() { for (int c = 0; c < CellCount; c++) if (!CellDeleted[c]) yield return c; }

	public List<int> ValidNodes() => NodeIterator().ToList();

	/// <summary>Nodes whose faces all have cells on both sides.</summary>
	public List<int> InternalNodes() =>
		NodeIterator().Where(n => _nodeFaces[n].Count > 0 && _nodeFaces[n].All(f => FaceCells[f].A >= 0 && FaceCells[f].B >= 0)).ToList();
	#endregion

	#region Half edges
	public HalfEdge HalfEdgeFlip(HalfEdge he) => new HalfEdge(he.fIdx, (byte)(1 - he.orient));
	public int HalfEdgeNodeBack(HalfEdge he) => he.orient == 0 ? FaceNodes[he.fIdx].A : FaceNodes[he.fIdx].B;
	public int HalfEdgeNodeForward(HalfEdge he) => he.orient == 0 ? FaceNodes[he.fIdx].B : FaceNodes[he.fIdx].A;
	public int HalfEdgeToCell(HalfEdge he) => he.orient == 0 ? FaceCells[he.fIdx].A : FaceCells[he.fIdx].B;
	public int HalfEdgeToOppositeCell(HalfEdge he) => he.orient == 0 ? FaceCells[he.fIdx].B : FaceCells[he.fIdx].A;

	/// <summary>Radians counter-clockwise from +x of the half edge leaving its back node.</summary>
	public virtual double HalfEdgeBearing(HalfEdge he) => (NodePoints[HalfEdgeNodeForward(he)] - NodePoints[HalfEdgeNodeBack(he)]).MathBearing;

	/// <summary>The half edges leaving a node.</summary>
	public List<HalfEdge> NodeToHalfEdges(int nIdx) =>
		_nodeFaces[nIdx].Select(f => new HalfEdge(f, (byte)(FaceNodes[f].A == nIdx ? 0 : 1))).ToList();

	/// <summary>
	/// The half edges leaving a node in counter-clockwise order of bearing; with start, the list
	/// begins at that half edge.
	/// </summary>
	public List<HalfEdge> NodeToSortedHalfEdges(int nIdx, HalfEdge? start = null)
	{
		var list = NodeToHalfEdges(nIdx).OrderBy(HalfEdgeBearing).ToList();
		if (start.HasValue)
		{
			int i = list.IndexOf(start.Value);
			if (i > 0) list = list.Skip(i).Concat(list.Take(i)).ToList();
		}
		return list;
	}

	public List<int> NodeToEdges(int nIdx) => new List<int>(_nodeFaces[nIdx]);
	public int NodeDegree(int nIdx) => _nodeFaces[nIdx].Count;

	/// <summary>The cells around a node, each once.</summary>
	public List<int> NodeToCells(int nIdx)
	{
		var cells = new List<int>();
		foreach (int f in _nodeFaces[nIdx])
		{
			var fc = FaceCells[f];
			if (fc.A >= 0 && !cells.Contains(fc.A)) cells.Add(fc.A);
			if (fc.B >= 0 && !cells.Contains(fc.B)) cells.Add(fc.B);
		}
		return cells;
	}

	/// <summary>The half edge from nodeA to nodeB, or HalfEdge.NullHalfEdge when no face joins them.</summary>
	public HalfEdge NodesToHalfEdge(int nodeA, int nodeB)
	{
		foreach (int f in _nodeFaces[nodeA])
		{
			var fn = FaceNodes[f];
			if (fn.A == nodeA && fn.B == nodeB) return new HalfEdge(f, 0);
			if (fn.B == nodeA && fn.A == nodeB) return new HalfEdge(f, 1);
		}
		return HalfEdge.NullHalfEdge;
	}

	/// <summary>A half edge leaving the node with no cell on its left, or NullHalfEdge.</summary>
	public HalfEdge NodeToBoundaryHalfEdge(int nIdx)
	{
		foreach (var he in NodeToHalfEdges(nIdx))
			if (HalfEdgeToCell(he) < 0) return he;
		return HalfEdge.NullHalfEdge;
	}

	/// <summary>
	/// The half edge that follows he around the face on its left: at the head node, the edge
	/// leaving it next clockwise from the way back.
	/// </summary>
	public HalfEdge HalfEdgeNextByNode(HalfEdge he)
	{
		var twin = HalfEdgeFlip(he);
		var around = NodeToSortedHalfEdges(HalfEdgeNodeForward(he), twin);
		return around[^1];
	}

	/// <summary>The half edge that he follows around the face on its left (the inverse of HalfEdgeNextByNode).</summary>
	public HalfEdge HalfEdgePrevByNode(HalfEdge he)
	{
		var around = NodeToSortedHalfEdges(HalfEdgeNodeBack(he), he);
		return HalfEdgeFlip(around.Count > 1 ? around[1] : around[0]);
	}

	public HalfEdge HalfEdgeNext(HalfEdge he) => HalfEdgeNextByNode(he);
	public HalfEdge HalfEdgePrev(HalfEdge he) => HalfEdgePrevByNode(he);

	/// <summary>The next half edge in the list of the cell on he's left; outside the mesh, the next by node.</summary>
	public virtual HalfEdge HalfEdgeNextByCell(HalfEdge he)
	{
		int c = HalfEdgeToCell(he);
		if (c < 0) return HalfEdgeNextByNode(he);
		var list = CellFaces[c];
		int i = list.IndexOf(he);
		if (i < 0) throw new DynamicMeshException($"Half edge {he.DebugString()} is not in cell {c}.");
		return list[(i + 1) % list.Count];
	}

	public HalfEdge HalfEdgePrevByCell(HalfEdge he)
	{
		int c = HalfEdgeToCell(he);
		if (c < 0) return HalfEdgePrevByNode(he);
		var list = CellFaces[c];
		int i = list.IndexOf(he);
		if (i < 0) throw new DynamicMeshException($"Half edge {he.DebugString()} is not in cell {c}.");
		return list[(i - 1 + list.Count) % list.Count];
	}
	#endregion

	#region Cells
	/// <summary>
	/// Puts cell (or a negative tag) on the left of he, without touching any cell's list of half
	/// edges: a breakline or the outer side of an island is tagged with its cell this way, and
	/// stays out of the list. With overwrite false a cell already there is kept.
	/// </summary>
	public void SetFaceCell(HalfEdge he, int cell, bool overwrite) => SetFaceCell(he.fIdx, he.orient, cell, overwrite);

	public void SetFaceCell(HalfEdge he, int cell) => SetFaceCell(he, cell, true);

	public void SetFaceCell(int fIdx, int side, int cell, bool overwrite)
	{
		var fc = FaceCells[fIdx];
		if (!overwrite && fc[side] >= 0) return;
		fc[side] = cell;
		FaceCells[fIdx] = fc;
	}

	/// <summary>Appends a half edge to a cell and puts the cell on its left.</summary>
	public void CellAddFace(int cIdx, int fIdx, byte orient)
	{
		SetFaceCell(fIdx, orient, cIdx, true);
		var he = new HalfEdge(fIdx, orient);
		if (!CellFaces[cIdx].Contains(he)) CellFaces[cIdx].Add(he);
	}

	/// <summary>Appends a face to a cell on its free side (A first).</summary>
	public void CellAddFace(int cIdx, int fIdx) => CellAddFace(cIdx, fIdx, (byte)(FaceCells[fIdx].A < 0 ? 0 : 1));

	/// <summary>
	/// Gives the cell the loop of nodes (in order), using the faces joining them: existing ones,
	/// new ones, or either, as mode says.
	/// </summary>
	public void SetCellNodes(int cIdx, IList<int> nodes, ElementMode mode)
	{
		foreach (var old in CellFaces[cIdx])
			if (HalfEdgeToCell(old) == cIdx) SetFaceCell(old, -1);
		CellFaces[cIdx].Clear();
		for (int i = 0; i < nodes.Count; i++)
		{
			int a = nodes[i], b = nodes[(i + 1) % nodes.Count];
			var he = mode == ElementMode.CREATE ? HalfEdge.NullHalfEdge : NodesToHalfEdge(a, b);
			if (he.IsNull())
			{
				if (mode == ElementMode.EXISTING)
					throw new MeshInvalidModification($"No face joins nodes {a} and {b}.");
				he = new HalfEdge(AddFace(a, b), 0);
			}
			CellAddFace(cIdx, he.fIdx, he.orient);
		}
	}

	public int AddCellFromNodes(IList<int> nodes, ElementMode mode = ElementMode.CREATE_OR_EXISTING)
	{
		int c = AddCell();
		SetCellNodes(c, nodes, mode);
		return c;
	}

	/// <summary>
	/// Makes a cell of every closed loop of half edges that has no cell yet and encloses area
	/// counter-clockwise. A loop around more than maxSides half edges is skipped (maxSides below 1
	/// means no limit).
	/// </summary>
	public void AddCellsFromFaces(int maxSides = -1)
	{
		foreach (int f in FaceIterator().ToList())
			for (byte o = 0; o <= 1; o++)
			{
				var start = new HalfEdge(f, o);
				if (HalfEdgeToCell(start) >= 0) continue;
				var loop = new List<HalfEdge>();
				var he = start;
				do
				{
					loop.Add(he);
					he = HalfEdgeNextByNode(he);
				} while (he != start && loop.Count <= FaceCount * 2);
				if (he != start || (maxSides > 0 && loop.Count > maxSides)) continue;
				if (SignedArea(loop.Select(HalfEdgeNodeBack)) <= 0) continue;
				int c = AddCell();
				foreach (var h in loop) CellAddFace(c, h.fIdx, h.orient);
			}
	}

	public List<int> CellToNodes(int cIdx) => CellFaces[cIdx].Select(HalfEdgeNodeBack).ToList();
	public int CellNumSides(int cIdx) => CellFaces[cIdx].Count;
	public bool NodeInCellTopology(int nIdx, int cIdx) => CellFaces[cIdx].Any(he => HalfEdgeNodeBack(he) == nIdx);

	public Polygon CellSimplePolygon(int cIdx) => new Polygon(CellToNodes(cIdx).Select(n => NodePoints[n]).ToList());
	public double CellSimpleArea(int cIdx) => Math.Abs(SignedArea(CellToNodes(cIdx)));

	/// <summary>
	/// The cell's outline built from a line per face (faceLine gives it from node A to node B, or
	/// null for the straight face), walked against the cell's order: a cell's half edges run
	/// counter-clockwise, so the outline runs clockwise, with the positive area that polygons are
	/// valid with here (ComplexPolygon's root, ConceptualMesh's area check).
	/// </summary>
	public Polygon CellGenericPolygon(int cIdx, Func<int, Polyline> faceLine)
	{
		var pts = new List<Point>();
		foreach (var he in CellFaces[cIdx])
		{
			var line = faceLine(he.fIdx);
			IEnumerable<Point> seq = line == null || line.Count < 2
				? new[] { NodePoints[FaceNodes[he.fIdx].A], NodePoints[FaceNodes[he.fIdx].B] }
				: line;
			var list = seq.ToList();
			if (he.orient == 1) list.Reverse();
			pts.AddRange(list.Take(list.Count - 1));
		}
		pts.Reverse();
		return new Polygon(pts);
	}

	/// <summary>
	/// Circumcentre of the cell: the mean of the circumcentres of each three consecutive corners
	/// (exact for a cell whose corners lie on one circle, a triangle giving its own).
	/// </summary>
	public Point CellCircumcenter(int cIdx)
	{
		var pts = CellToNodes(cIdx).Select(n => NodePoints[n]).ToList();
		int count = pts.Count;
		if (count < 3) return new Point(pts.Average(p => p.X), pts.Average(p => p.Y));
		int triangles = count == 3 ? 1 : count;
		double x = 0, y = 0;
		for (int i = 0; i < triangles; i++)
		{
			var c = Triangle.ComputeCircumCircle(pts[i], pts[(i + 1) % count], pts[(i + 2) % count]).Center;
			x += c.X;
			y += c.Y;
		}
		return new Point(x / triangles, y / triangles);
	}

	/// <summary>Segment of a half-edge, from the node it leaves to the node it reaches.</summary>
	public Segment FaceSegment(HalfEdge he) => new Segment(NodePoints[HalfEdgeNodeBack(he)], NodePoints[HalfEdgeNodeForward(he)]);

	/// <summary>Circumcentre of a cell's first three corners, pulled toward the centroid until it lies clearance of the cell's size inside it.</summary>
	public Point CellNudgedCircumcenter(int cIdx, double clearance)
	{
		var nodes = CellToNodes(cIdx);
		var pts = nodes.Select(n => NodePoints[n]).ToList();
		var centroid = new Point(pts.Average(p => p.X), pts.Average(p => p.Y));
		if (pts.Count < 3) return centroid;
		var cc = Triangle.ComputeCircumCircle(pts[0], pts[1], pts[2]).Center;
		var poly = new Polygon(pts);
		double size = Math.Sqrt(Math.Abs(poly.Area));
		for (double t = 1.0; t > 0; t -= 0.05)
		{
			var p = centroid.Toward(cc, t);
			if (poly.Contains(p) && poly.Segments.All(s => s.DistanceToPoint(p) >= clearance * size)) return p;
		}
		return centroid;
	}

	/// <summary>
	/// Joins two nodes of the same cell with a new face and splits the cell in two; newCell is the
	/// part after nodeA (from nodeB round to nodeA keeps the old index). False when the nodes share
	/// no cell or are neighbours.
	/// </summary>
	public bool SplitCell(int nodeA, int nodeB, out int newCell)
	{
		newCell = -1;
		foreach (int c in NodeToCells(nodeA))
		{
			var list = CellFaces[c];
			int ia = list.FindIndex(h => HalfEdgeNodeBack(h) == nodeA);
			int ib = list.FindIndex(h => HalfEdgeNodeBack(h) == nodeB);
			if (ia < 0 || ib < 0 || ia == ib) continue;
			int n = list.Count;
			if ((ia + 1) % n == ib || (ib + 1) % n == ia) return false;
			var partA = new List<HalfEdge>(); // nodeA .. nodeB
			for (int i = ia; i != ib; i = (i + 1) % n) partA.Add(list[i]);
			var partB = new List<HalfEdge>(); // nodeB .. nodeA
			for (int i = ib; i != ia; i = (i + 1) % n) partB.Add(list[i]);
			int f = AddFace(nodeB, nodeA);
			newCell = AddCell();
			list.Clear();
			list.AddRange(partB);
			CellAddFace(c, f, 1);                  // nodeA -> nodeB closes partB
			foreach (var h in partA) CellAddFace(newCell, h.fIdx, h.orient);
			CellAddFace(newCell, f, 0);            // nodeB -> nodeA closes partA
			return true;
		}
		return false;
	}

	public bool SplitCell(int nodeA, int nodeB) => SplitCell(nodeA, nodeB, out _);

	/// <summary>
	/// Puts a new node at point on face fIdx: the face keeps node A to the new node and a new face
	/// (otherFace) runs from the new node to the old node B, with the same cells, which list both.
	/// </summary>
	public int SplitFace(int fIdx, Point point, out int otherFace)
	{
		var nodes = FaceNodes[fIdx];
		var cells = FaceCells[fIdx];
		int n = AddNode(point);
		_nodeFaces[nodes.B].Remove(fIdx);
		FaceNodes[fIdx] = new Duple<int>(nodes.A, n);
		_nodeFaces[n].Add(fIdx);
		otherFace = AddFace(n, nodes.B, cells.A, cells.B);
		if (cells.A >= 0)
		{
			var l = CellFaces[cells.A];
			l.Insert(l.IndexOf(new HalfEdge(fIdx, 0)) + 1, new HalfEdge(otherFace, 0));
		}
		if (cells.B >= 0)
		{
			var l = CellFaces[cells.B];
			l.Insert(l.IndexOf(new HalfEdge(fIdx, 1)), new HalfEdge(otherFace, 1));
		}
		return n;
	}
	#endregion

	#region Geometry
	public Segment FaceSegment(int fIdx) => new Segment(NodePoints[FaceNodes[fIdx].A], NodePoints[FaceNodes[fIdx].B]);
	public virtual double FaceLength(int fIdx) => FaceSegment(fIdx).Length;
	public Polyline FaceSimpleGeometry(int fIdx) => FaceSegment(fIdx).AsPolyline();

	/// <summary>Moves a node; with check, a move that would fold a cell over is refused.</summary>
	public virtual bool MovePoint(int nIdx, Point p, bool check = true)
	{
		if (check && !CheckValidMove(nIdx, p)) return false;
		NodePoints[nIdx] = p;
		return true;
	}

	/// <summary>True when every cell around the node keeps a positive (counter-clockwise) area after the move.</summary>
	public virtual bool CheckValidMove(int nIdx, Point pnt)
	{
		var old = NodePoints[nIdx];
		NodePoints[nIdx] = pnt;
		try
		{
			return NodeToCells(nIdx).All(c => SignedArea(CellToNodes(c)) > 0);
		}
		finally
		{
			NodePoints[nIdx] = old;
		}
	}

	/// <summary>
	/// Turns the face between two triangles to join the two other corners. False when either side
	/// is not a triangle or the new diagonal would fold a cell.
	/// </summary>
	public virtual bool FlipFace(int fIdx)
	{
		var cells = FaceCells[fIdx];
		if (cells.A < 0 || cells.B < 0 || CellNumSides(cells.A) != 3 || CellNumSides(cells.B) != 3) return false;
		var heA = new HalfEdge(fIdx, 0);
		var heB = new HalfEdge(fIdx, 1);
		int a = FaceNodes[fIdx].A, b = FaceNodes[fIdx].B;
		int c = HalfEdgeNodeForward(HalfEdgeNextByCell(heA));   // third corner of cell A
		int d = HalfEdgeNodeForward(HalfEdgeNextByCell(heB));   // third corner of cell B
		if (SignedArea(new[] { c, d, b }) <= 0 || SignedArea(new[] { d, c, a }) <= 0) return false;
		var aNext = HalfEdgeNextByCell(heA); // b -> c
		var aPrev = HalfEdgePrevByCell(heA); // c -> a
		var bNext = HalfEdgeNextByCell(heB); // a -> d
		var bPrev = HalfEdgePrevByCell(heB); // d -> b
		_nodeFaces[a].Remove(fIdx);
		_nodeFaces[b].Remove(fIdx);
		FaceNodes[fIdx] = new Duple<int>(c, d);
		_nodeFaces[c].Add(fIdx);
		_nodeFaces[d].Add(fIdx);
		CellFaces[cells.A].Clear();
		CellFaces[cells.B].Clear();
		// Cell A: c -> d -> b -> c ; cell B: d -> c -> a -> d
		CellAddFace(cells.A, fIdx, 0);
		CellAddFace(cells.A, bPrev.fIdx, bPrev.orient);
		CellAddFace(cells.A, aNext.fIdx, aNext.orient);
		CellAddFace(cells.B, fIdx, 1);
		CellAddFace(cells.B, aPrev.fIdx, aPrev.orient);
		CellAddFace(cells.B, bNext.fIdx, bNext.orient);
		return true;
	}

	/// <summary>Moves every node through the transformer.</summary>
	public virtual void Transform(ISpatialTransformer transformer, bool reverse)
	{
		var moved = reverse ? transformer.ReverseTransform(NodePoints) : transformer.Transform(NodePoints);
		for (int i = 0; i < moved.Count; i++) NodePoints[i] = moved[i];
	}

	/// <summary>Moves the nodes named at the even positions of a node mapping (as AddCartesian returns) through the transformer.</summary>
	public void TransformSelected(ISpatialTransformer transformer, int[,] mapping)
	{
		var nodes = new List<int>();
		for (int i = 0; i < mapping.GetLength(0); i += 2)
			for (int j = 0; j < mapping.GetLength(1); j += 2)
				if (mapping[i, j] >= 0) nodes.Add(mapping[i, j]);
		var moved = transformer.Transform(nodes.Select(n => NodePoints[n]).ToList());
		for (int k = 0; k < nodes.Count; k++) NodePoints[nodes[k]] = moved[k];
	}

	/// <summary>
	/// Adds an nx by ny grid of nodes spanning lowerLeft to upperRight with its faces and quad
	/// cells. The returned mapping is (2nx-1) by (2ny-1): nodes at even positions, faces at the
	/// positions between them and cells at odd/odd positions.
	/// </summary>
	public int[,] AddCartesian(int nx, int ny, Point lowerLeft, Point upperRight)
	{
		var map = new int[2 * nx - 1, 2 * ny - 1];
		for (int i = 0; i < map.GetLength(0); i++)
			for (int j = 0; j < map.GetLength(1); j++)
				map[i, j] = -1;
		double dx = nx > 1 ? (upperRight.X - lowerLeft.X) / (nx - 1) : 0;
		double dy = ny > 1 ? (upperRight.Y - lowerLeft.Y) / (ny - 1) : 0;
		for (int i = 0; i < nx; i++)
			for (int j = 0; j < ny; j++)
				map[2 * i, 2 * j] = AddNode(new Point(lowerLeft.X + i * dx, lowerLeft.Y + j * dy));
		for (int i = 0; i < nx; i++)
			for (int j = 0; j < ny; j++)
			{
				if (i + 1 < nx) map[2 * i + 1, 2 * j] = AddFace(map[2 * i, 2 * j], map[2 * i + 2, 2 * j]);
				if (j + 1 < ny) map[2 * i, 2 * j + 1] = AddFace(map[2 * i, 2 * j], map[2 * i, 2 * j + 2]);
			}
		for (int i = 0; i + 1 < nx; i++)
			for (int j = 0; j + 1 < ny; j++)
			{
				int c = AddCell();
				map[2 * i + 1, 2 * j + 1] = c;
				CellAddFace(c, map[2 * i + 1, 2 * j], 0);      // bottom, west to east
				CellAddFace(c, map[2 * i + 2, 2 * j + 1], 0);  // east side, south to north
				CellAddFace(c, map[2 * i + 1, 2 * j + 2], 1);  // top, east to west
				CellAddFace(c, map[2 * i, 2 * j + 1], 1);      // west side, north to south
			}
		return map;
	}

	private double SignedArea(IEnumerable<int> nodes)
	{
		var pts = nodes.Select(n => NodePoints[n]).ToList();
		double twice = 0;
		for (int i = 0; i < pts.Count; i++)
		{
			var p = pts[i];
			var q = pts[(i + 1) % pts.Count];
			twice += p.X * q.Y - q.X * p.Y;
		}
		return twice / 2.0;
	}
	#endregion

	#region Searching
	public SpatialIndex<int> PointIndex()
	{
		var idx = new SpatialIndex<int>(NodeExtent(), SpatialIndex.ReasonableBinCount(Math.Max(1, NodeCount)));
		foreach (int n in NodeIterator()) idx.Add(NodePoints[n], n);
		return idx;
	}

	public SpatialIndex<int> CellIndex()
	{
		var idx = new SpatialIndex<int>(NodeExtent(), SpatialIndex.ReasonableBinCount(Math.Max(1, CellCount)));
		foreach (int c in CellIterator())
			if (CellFaces[c].Count >= 3) idx.Add(CellSimplePolygon(c).Extent, c);
		return idx;
	}

	public SpatialIndex<int> FaceIndex()
	{
		var idx = new SpatialIndex<int>(NodeExtent(), SpatialIndex.ReasonableBinCount(Math.Max(1, FaceCount)));
		foreach (int f in FaceIterator()) idx.Add(FaceSegment(f), f);
		return idx;
	}

	private Extent NodeExtent()
	{
		var pts = NodeIterator().Select(n => NodePoints[n]).ToList();
		if (pts.Count == 0) return Extent.UnitExtent();
		var ext = PointCollection.ComputeExtent(pts);
		double pad = Math.Max(1e-6, 1e-6 * Math.Max(ext.Width, ext.Height));
		return new Extent(ext.MinX - pad, ext.MaxX + pad, ext.MinY - pad, ext.MaxY + pad);
	}

	/// <summary>
	/// The node nearest point within tolerance, or -1. The point index is built on first use and
	/// handed back through index for later calls.
	/// </summary>
	public int FindNearestNode(Point point, ref SpatialIndex<int> index, double tolerance)
	{
		index ??= PointIndex();
		int best = -1;
		double bestD = double.MaxValue;
		foreach (int n in index.GetElements(point, Math.Max(tolerance, 1e-12)))
		{
			if (NodeDeleted[n]) continue;
			double d = NodePoints[n].DistanceTo(point);
			if (d <= tolerance && d < bestD) { best = n; bestD = d; }
		}
		return best;
	}

	/// <summary>The cell whose outline contains point, or -1.</summary>
	public int FindCellContaining(Point point, SpatialIndex<int> cellIndex)
	{
		foreach (int c in cellIndex.GetElements(point))
			if (!CellDeleted[c] && CellSimplePolygon(c).Contains(point)) return c;
		return -1;
	}

	/// <summary>The corner nearest point of the cell containing it, or -1 outside the mesh.</summary>
	public int FindNearestNodeByContainingCell(Point point, SpatialIndex<int> cellIndex)
	{
		int c = FindCellContaining(point, cellIndex);
		if (c < 0) return -1;
		return CellToNodes(c).OrderBy(n => NodePoints[n].DistanceTo(point)).First();
	}
	#endregion

	#region Checking
	/// <summary>Checks that faces, cells and half edges agree; returns true when no error is found.</summary>
	public virtual bool CheckMesh(out List<DynamicMeshError> errors)
	{
		errors = new List<DynamicMeshError>();
		for (int n = 0; n < NodeCount; n++)
		{
			if (NodeDeleted[n]) continue;
			var p = NodePoints[n];
			if (p.IsNull()) errors.Add(new DynamicMeshError(DynamicMeshErrorType.NULL_POINT, n));
			else if (!double.IsFinite(p.X) || !double.IsFinite(p.Y)) errors.Add(new DynamicMeshError(DynamicMeshErrorType.NONFINITE_POINT, n));
		}
		for (int f = 0; f < FaceCount; f++)
		{
			if (FaceDeleted[f]) continue;
			var fn = FaceNodes[f];
			if (fn.A < 0 || fn.A >= NodeCount || fn.B < 0 || fn.B >= NodeCount || NodeDeleted[fn.A] || NodeDeleted[fn.B])
			{
				errors.Add(new DynamicMeshError(DynamicMeshErrorType.FACE_INVALID_NODE, f));
				continue;
			}
			if (!_nodeFaces[fn.A].Contains(f) || !_nodeFaces[fn.B].Contains(f))
				errors.Add(new DynamicMeshError(DynamicMeshErrorType.FACE_NODE_MISMATCH, f));
			for (byte o = 0; o <= 1; o++)
			{
				int c = HalfEdgeToCell(new HalfEdge(f, o));
				if (c < 0) continue;
				if (c >= CellCount || CellDeleted[c]) errors.Add(new DynamicMeshError(DynamicMeshErrorType.FACE_INVALID_CELL, f));
				else if (!CellFaces[c].Contains(new HalfEdge(f, o))) errors.Add(new DynamicMeshError(DynamicMeshErrorType.FACE_CELL_MISMATCH, f) { orient = (sbyte)o });
			}
		}
		for (int c = 0; c < CellCount; c++)
		{
			if (CellDeleted[c]) continue;
			var list = CellFaces[c];
			for (int i = 0; i < list.Count; i++)
			{
				var he = list[i];
				if (he.fIdx < 0 || he.fIdx >= FaceCount || FaceDeleted[he.fIdx]) { errors.Add(new DynamicMeshError(DynamicMeshErrorType.CELL_INVALID_FACE, c)); continue; }
				if (HalfEdgeToCell(he) != c) errors.Add(new DynamicMeshError(DynamicMeshErrorType.CELL_FACE_MISMATCH, c));
				var next = list[(i + 1) % list.Count];
				if (HalfEdgeNodeForward(he) != HalfEdgeNodeBack(next)) errors.Add(new DynamicMeshError(DynamicMeshErrorType.HALFEDGE_MISMATCH, c));
			}
			if (list.Count >= 3 && SignedArea(CellToNodes(c)) <= 0) errors.Add(new DynamicMeshError(DynamicMeshErrorType.CELL_NONPOSITIVE_AREA, c));
		}
		return errors.Count == 0;
	}
	#endregion

	#region Json
	/// <summary>[[x, y], ...] for a polyline, or null.</summary>
	public static object SerializePolyline(Polyline polyline) =>
		polyline == null ? null : ((IEnumerable<Point>)polyline).Select(p => new[] { p.X, p.Y }).ToList();

	public static Polyline DeserializePolyline(JsonElement element)
	{
		if (element.ValueKind != JsonValueKind.Array) return null;
		var pl = new Polyline();
		foreach (var pt in element.EnumerateArray())
			pl.Add(pt[0].GetDouble(), pt[1].GetDouble());
		return pl;
	}

	public virtual Dictionary<string, object> NodeSimpleRepr(int nIdx) => new()
	{
		["x"] = NodePoints[nIdx].X,
		["y"] = NodePoints[nIdx].Y,
		["deleted"] = NodeDeleted[nIdx],
	};

	public virtual Dictionary<string, object> FaceSimpleRepr(int fIdx) => new()
	{
		["nodes"] = new[] { FaceNodes[fIdx].A, FaceNodes[fIdx].B },
		["cells"] = new[] { FaceCells[fIdx].A, FaceCells[fIdx].B },
		["deleted"] = FaceDeleted[fIdx],
	};

	public virtual Dictionary<string, object> CellSimpleRepr(int cIdx) => new()
	{
		["halfEdges"] = CellFaces[cIdx].Select(he => new[] { he.fIdx, he.orient }).ToList(),
		["deleted"] = CellDeleted[cIdx],
	};

	/// <summary>The mesh as plain lists and dictionaries (Nodes, Faces, Cells), ready to write as JSON.</summary>
	public virtual Dictionary<string, object> SimpleRepr() => new()
	{
		["Nodes"] = Enumerable.Range(0, NodeCount).Select(NodeSimpleRepr).ToList(),
		["Faces"] = Enumerable.Range(0, FaceCount).Select(FaceSimpleRepr).ToList(),
		["Cells"] = Enumerable.Range(0, CellCount).Select(CellSimpleRepr).ToList(),
	};

	/// <summary>Adds the nodes, faces and cells of a SimpleRepr read back from JSON.</summary>
	public virtual void UpdateFromJson(Dictionary<string, JsonElement> simpleRepr)
	{
		foreach (var rec in simpleRepr["Nodes"].EnumerateArray())
		{
			int n = AddNode(new Point(rec.GetProperty("x").GetDouble(), rec.GetProperty("y").GetDouble()));
			UpdateNodeFromJson(n, rec);
		}
		foreach (var rec in simpleRepr["Faces"].EnumerateArray())
		{
			var nodes = rec.GetProperty("nodes");
			int f = AddFace(nodes[0].GetInt32(), nodes[1].GetInt32());
			UpdateFaceFromJson(f, rec);
		}
		foreach (var rec in simpleRepr["Cells"].EnumerateArray())
		{
			int c = AddCell();
			UpdateCellFromJson(c, rec);
		}
	}

	public virtual void UpdateNodeFromJson(int nIdx, JsonElement rec)
	{
		if (rec.TryGetProperty("deleted", out var d) && d.GetBoolean()) NodeDeleted[nIdx] = true;
	}

	public virtual void UpdateFaceFromJson(int fIdx, JsonElement rec)
	{
		if (rec.TryGetProperty("cells", out var cells))
			FaceCells[fIdx] = new Duple<int>(cells[0].GetInt32(), cells[1].GetInt32());
		if (rec.TryGetProperty("deleted", out var d) && d.GetBoolean()) DeleteFace(fIdx, false);
	}

	public virtual void UpdateCellFromJson(int cIdx, JsonElement rec)
	{
		if (rec.TryGetProperty("halfEdges", out var hes))
			foreach (var he in hes.EnumerateArray())
				CellFaces[cIdx].Add(new HalfEdge(he[0].GetInt32(), (byte)he[1].GetInt32()));
		if (rec.TryGetProperty("deleted", out var d) && d.GetBoolean()) CellDeleted[cIdx] = true;
	}
	#endregion
}
