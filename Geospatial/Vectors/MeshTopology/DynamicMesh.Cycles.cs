using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;
using System.Text.Json.Serialization;
using Geospatial.DataStructures;

namespace Geospatial.Vectors.MeshTopology;

/// <summary>
/// The DynamicMesh members that the patch, gap-filling and clearing code call: undeleting,
/// re-pointing a face end, finding boundary cycles, stitching node strings and the mesh boundary
/// as a complex polygon.
/// </summary>
public partial class DynamicMesh
{
	/// <summary>The options every mesh JSON file is read and written with (NaN and infinities allowed).</summary>
	public static JsonSerializerOptions JsonOptions() => new()
	{
		NumberHandling = JsonNumberHandling.AllowNamedFloatingPointLiterals,
		IncludeFields = true,
	};

	/// <summary>Clears the deleted flag of a node (its faces are undeleted separately).</summary>
	public void UndeleteNode(int nIdx) => NodeDeleted[nIdx] = false;

	/// <summary>Clears the deleted flag of a face and puts it back on its two nodes.</summary>
	public void UndeleteFace(int fIdx)
	{
		if (!FaceDeleted[fIdx]) return;
		FaceDeleted[fIdx] = false;
		var nodes = FaceNodes[fIdx];
		if (!_nodeFaces[nodes.A].Contains(fIdx)) _nodeFaces[nodes.A].Add(fIdx);
		if (!_nodeFaces[nodes.B].Contains(fIdx)) _nodeFaces[nodes.B].Add(fIdx);
	}

	/// <summary>
	/// Moves end side (0 = A, 1 = B) of a face to another node. With updateNodes the face is also
	/// moved from the old node's face list to the new one's.
	/// </summary>
	public void SetFaceNode(int fIdx, int side, int nIdx, bool updateNodes)
	{
		var fn = FaceNodes[fIdx];
		int old = fn[side];
		fn[side] = nIdx;
		FaceNodes[fIdx] = fn;
		if (!updateNodes || old == nIdx) return;
		if (old != fn[1 - side]) _nodeFaces[old].Remove(fIdx);
		if (!_nodeFaces[nIdx].Contains(fIdx)) _nodeFaces[nIdx].Add(fIdx);
	}

	/// <summary>The live nodes within tolerance of point; the point index is built on first use.</summary>
	public List<int> FindNodes(Point point, ref SpatialIndex<int> index, double tolerance)
	{
		index ??= PointIndex();
		var found = new List<int>();
		foreach (int n in index.GetElements(point, Math.Max(tolerance, 1e-12)))
			if (!NodeDeleted[n] && NodePoints[n].DistanceTo(point) <= tolerance && !found.Contains(n))
				found.Add(n);
		return found;
	}

	/// <summary>The middle of the straight face.</summary>
	public Point FaceMidPoint(int fIdx) => 0.5 * (NodePoints[FaceNodes[fIdx].A] + NodePoints[FaceNodes[fIdx].B]);

	/// <summary>
	/// Walks the loops of half edges among the faces whose nodes are below maxNode: only those with
	/// no cell on their left unless includeCelled. Each loop is returned as its node list (the
	/// region walked lies on the left, so a loop around the outside of the mesh is clockwise). With
	/// splitSpurs, faces walked out and straight back (no area on either side) are cut out of the
	/// loop and returned, as open node strings, in linearFeatures at the same index; a loop made
	/// of spurs alone leaves an empty cycle.
	/// </summary>
	public List<List<int>> FindCycles(int maxNode, out List<List<List<int>>> linearFeatures, bool includeCelled, bool splitSpurs)
	{
		var cycles = new List<List<int>>();
		linearFeatures = new List<List<List<int>>>();
		var visited = new HashSet<HalfEdge>();
		bool Walkable(HalfEdge he) => !FaceDeleted[he.fIdx] && FaceNodes[he.fIdx].A < maxNode && FaceNodes[he.fIdx].B < maxNode
			&& (includeCelled || HalfEdgeToCell(he) < 0);
		foreach (int f in FaceIterator())
		{
			for (byte o = 0; o < 2; o++)
			{
				var start = new HalfEdge(f, o);
				if (visited.Contains(start) || !Walkable(start)) continue;
				var loop = new List<HalfEdge>();
				var he = start;
				while (visited.Add(he))
				{
					loop.Add(he);
					he = HalfEdgeNextByNode(he);
					if (!Walkable(he)) break;
				}
				var lines = new List<List<int>>();
				var nodes = splitSpurs ? CutSpurs(loop, lines) : loop.Select(HalfEdgeNodeBack).ToList();
				cycles.Add(nodes);
				linearFeatures.Add(lines);
			}
		}
		return cycles;
	}

	/// <summary>
	/// Removes out-and-back runs (a half edge followed, possibly after more spurs, by its own twin)
	/// from a loop, adding each run's node string to lines; returns the loop's remaining nodes.
	/// </summary>
	private List<int> CutSpurs(List<HalfEdge> loop, List<List<int>> lines)
	{
		var stack = new List<HalfEdge>();
		var spurFaces = new HashSet<int>();
		foreach (var he in loop.Concat(loop))
		{
			if (stack.Count > 0 && stack[^1] == HalfEdgeFlip(he))
			{
				spurFaces.Add(he.fIdx);
				stack.RemoveAt(stack.Count - 1);
			}
			else
				stack.Add(he);
		}
		var kept = loop.Where(he => !spurFaces.Contains(he.fIdx)).ToList();
		// Each spur becomes an open string of nodes, chained through shared ends.
		var spurEdges = loop.Where(he => spurFaces.Contains(he.fIdx) && he.orient == 0).Select(he => FaceNodes[he.fIdx]).ToList();
		while (spurEdges.Count > 0)
		{
			var line = new List<int> { spurEdges[0].A, spurEdges[0].B };
			spurEdges.RemoveAt(0);
			bool grown = true;
			while (grown)
			{
				grown = false;
				for (int i = 0; i < spurEdges.Count; i++)
				{
					var e = spurEdges[i];
					if (e.A == line[^1]) line.Add(e.B);
					else if (e.B == line[^1]) line.Add(e.A);
					else if (e.B == line[0]) line.Insert(0, e.A);
					else if (e.A == line[0]) line.Insert(0, e.B);
					else continue;
					spurEdges.RemoveAt(i);
					grown = true;
					break;
				}
			}
			lines.Add(line);
		}
		return kept.Select(HalfEdgeNodeBack).ToList();
	}

	/// <summary>
	/// Joins two node strings running side by side with triangles, stepping each time along the
	/// string whose next node gives the shorter diagonal. New faces are added to newFaces. With
	/// issueErrors an empty string throws; otherwise nothing is done.
	/// </summary>
	public void StitchNodeStringsNearest(List<int> nodesA, List<int> nodesB, List<int> newFaces, bool issueErrors)
	{
		if (nodesA.Count == 0 || nodesB.Count == 0)
		{
			if (issueErrors)
				throw new DynamicMeshException("Cannot stitch an empty node string.");
			return;
		}
		Stitch(nodesA, nodesB, newFaces, false);
	}

	/// <summary>
	/// As StitchNodeStringsNearest, but two steps that can be taken together on both strings make
	/// a quad instead of two triangles.
	/// </summary>
	public void StitchNodeStringsMixed(List<int> nodesA, List<int> nodesB, List<int> newFaces)
	{
		if (nodesA.Count == 0 || nodesB.Count == 0) return;
		Stitch(nodesA, nodesB, newFaces, true);
	}

	private void Stitch(List<int> a, List<int> b, List<int> newFaces, bool quads)
	{
		int i = 0, j = 0;
		double D(int p, int q) => NodePoints[p].DistanceTo(NodePoints[q]);
		while (i < a.Count - 1 || j < b.Count - 1)
		{
			List<int> cell;
			bool stepA = j == b.Count - 1 || (i < a.Count - 1 && D(a[i + 1], b[j]) <= D(a[i], b[j + 1]));
			if (quads && i < a.Count - 1 && j < b.Count - 1 && a.Count - i == b.Count - j)
			{
				cell = new List<int> { a[i], a[i + 1], b[j + 1], b[j] };
				i++; j++;
			}
			else if (stepA)
			{
				cell = new List<int> { a[i], a[i + 1], b[j] };
				i++;
			}
			else
			{
				cell = new List<int> { a[i], b[j + 1], b[j] };
				j++;
			}
			cell = cell.Distinct().ToList();
			if (cell.Count < 3) continue;
			if (SignedArea(cell) < 0) cell.Reverse();   // cells run counter-clockwise
			int before = FaceCount;
			AddCellFromNodes(cell);
			for (int f = before; f < FaceCount; f++) newFaces?.Add(f);
		}
	}

	/// <summary>
	/// The loops of the faces with a cell on one side only, as node lists, each walked along the
	/// half edges without a cell (whichever way round the mesh's cells run); null when a loop does
	/// not close.
	/// </summary>
	private List<List<int>> BoundaryLoops()
	{
		bool Open(HalfEdge he) => !FaceDeleted[he.fIdx] && HalfEdgeToCell(he) < 0 && HalfEdgeToOppositeCell(he) >= 0;
		var loops = new List<List<int>>();
		var visited = new HashSet<HalfEdge>();
		foreach (int f in FaceIterator())
		{
			for (byte o = 0; o < 2; o++)
			{
				var start = new HalfEdge(f, o);
				if (!Open(start) || visited.Contains(start)) continue;
				var nodes = new List<int>();
				var he = start;
				while (visited.Add(he))
				{
					nodes.Add(HalfEdgeNodeBack(he));
					// The next open half edge at the head: the first clockwise from the way back.
					var next = NodeToSortedHalfEdges(HalfEdgeNodeForward(he), HalfEdgeFlip(he)).Where(Open).ToList();
					if (next.Count == 0) return null;
					he = next[^1];
				}
				if (he != start || nodes.Count < 3) return null;
				loops.Add(nodes);
			}
		}
		return loops;
	}

	/// <summary>
	/// The outline of the mesh's cells as a complex polygon, one ring per boundary loop: the
	/// largest clockwise (the positive area that ComplexPolygon asks of its root), the others, its
	/// holes, counter-clockwise. False when there is no valid outline.
	/// </summary>
	public bool TryExtractBoundaryComplexPolygon(out ComplexPolygon polygon)
	{
		polygon = null;
		var loops = BoundaryLoops();
		if (loops == null || loops.Count == 0) return false;
		var rings = loops.Select(l => new Polygon(l.Select(n => NodePoints[n]).ToList())).OrderByDescending(r => Math.Abs(r.Area)).ToList();
		for (int i = 0; i < rings.Count; i++)
			if ((rings[i].Area > 0) != (i == 0)) rings[i].Reverse();
		return ComplexPolygon.TryCreateComplexPolygon(rings, out polygon);
	}

	/// <summary>
	/// A constrained Delaunay triangulation of the mesh's faces: the outline of the cells (if any)
	/// as perimeter rings, largest first, and every other face as a two-point breakline. Each TIN
	/// point carries nodeValue of its node as Z.
	/// </summary>
	public DynamicTINFactory<T> TriangulateMesh<T>(Func<int, double> nodeValue) where T : struct, IPredicates
	{
		var factory = new DynamicTINFactory<T>();
		var loops = BoundaryLoops() ?? new List<List<int>>();
		var boundaryFaces = new HashSet<int>();
		foreach (var loop in loops.OrderByDescending(l => Math.Abs(SignedArea(l))))
		{
			factory.AddPerimeter(new Polygon(loop.Select(n => NodePoints[n]).ToList(), loop.Select(nodeValue).ToList()));
			for (int i = 0; i < loop.Count; i++)
				boundaryFaces.Add(NodesToHalfEdge(loop[i], loop[(i + 1) % loop.Count]).fIdx);
		}
		foreach (int f in FaceIterator())
		{
			if (boundaryFaces.Contains(f)) continue;
			var fn = FaceNodes[f];
			factory.AddBreakline(new Polyline(new[] { NodePoints[fn.A], NodePoints[fn.B] }, new[] { nodeValue(fn.A), nodeValue(fn.B) }));
		}
		factory.ComputeTIN();
		return factory;
	}
}
