/*
 * Builds an arc-node topology from polylines or polygons by two routes. ImportPolylines and
 * ImportPolygons both go through ImportPolylinesOrPolygons_Tin. That method triangulates the
 * existing arcs and the new lines together as breaklines, finds the points where arcs must start
 * or end, and walks the constrained edges between those points to rebuild the arcs, reusing
 * existing node and arc fids where it can. ImportPolylinesAsArcs instead cuts each line at its
 * sorted pairwise intersections, snaps nodes through a spatial index, and then merges the two arcs
 * at each node they alone share. Each route keeps its working state in locals shared by nested
 * local functions.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using Utility.Geometry;
using Utility.Progress;
using Geospatial.Drawing;
using Geospatial.Extensions;
using Geospatial.Vectors.Voronoi;
using Geospatial.DataStructures;
using Geospatial.GeometryCore;

namespace Geospatial.Vectors.Topology
{
	public static class TopologyHelpers
	{

		#region Polyline Importing

		/// <summary>
		/// Settings read by both import routes. The parameterless constructor sets the defaults,
		/// but default(TopologyImportOptions) bypasses it and leaves every field zero or false,
		/// which the TIN route rejects because RemoveCollinearInternalPoints is then false.
		/// </summary>
		public struct TopologyImportOptions
		{
			/// <summary>
			/// ImportPolylinesAsArcs drops input lines shorter than this before it looks for
			/// intersections.
			/// </summary>
			public double MinimumArcLength;
			/// <summary>
			/// In ImportPolylinesAsArcs, a new node point reuses any existing node strictly closer
			/// than this distance.
			/// </summary>
			public double NodeSnapToNodeDistance;
			/// <summary>
			/// An intersection whose fraction along its segment is at least this value counts as
			/// lying on the segment's end vertex, and one at most 1 minus this value counts as
			/// lying on its start vertex. With 0.999, a fraction of 0.9995 snaps forward and 0.0005
			/// snaps back.
			/// </summary>
			public double NodeSnapToVerticeFraction;

			/// <summary>
			/// Both flags are read only by ImportPolylinesAsArcs. Hanging pieces lie before a
			/// line's first intersection or after its last one, and floating lines have no
			/// intersections at all.
			/// </summary>
			public bool RemoveHangingArcs;
			public bool RemoveFloatingArcs;

			/// <summary>
			/// When set, a node touched by exactly two ends of different arcs is dissolved by
			/// merging those arcs.
			/// </summary>
			public bool PostMergeArcs;

			/// <summary>
			/// The TIN route throws when this is false and always drops vertices whose incoming and
			/// outgoing bearings are exactly equal.
			/// </summary>
			public bool RemoveCollinearInternalPoints;

			public TopologyImportOptions()
			{
				MinimumArcLength = 1e-4;
				NodeSnapToNodeDistance = 1e-4;
				NodeSnapToVerticeFraction = 0.999;
				RemoveHangingArcs = false;
				RemoveFloatingArcs = false;
				PostMergeArcs = true;
				RemoveCollinearInternalPoints = true;
			}
		}

		/// <summary>
		/// Delegates to the TIN route and discards its TinImportResult.
		/// </summary>
		public static void ImportPolylines(this Topology topo, IReadOnlyList<Polyline> lines, TopologyImportOptions opts, ProgressReporter? reporter = null)
		{
			reporter = reporter ?? ProgressReporter.None();
			topo.ImportPolylinesOrPolygons_Tin(lines, opts, reporter);
		}

		/// <summary>
		/// Polygons are passed on as an IReadOnlyList&lt;Polyline&gt; through interface covariance,
		/// so each Polygon is traced as its outline polyline.
		/// </summary>
		public static void ImportPolygons(this Topology topo, IReadOnlyList<Polygon> polygons, TopologyImportOptions opts, ProgressReporter? reporter = null)
		{
			reporter = reporter ?? ProgressReporter.None();
			topo.ImportPolylinesOrPolygons_Tin(polygons, opts, reporter);
		}

		/// <summary>
		/// Per-node record used by ImportPolylinesAsArcs, holding up to two attached arc ends, with
		/// -1 marking an empty slot. DefinitelyNeeded marks a node that the post-merge pass must
		/// keep: one with three or more arc ends, or one whose two ends belong to the same arc,
		/// where a merge would fold an arc onto itself.
		/// </summary>
		public struct SimpleNodeConnectivity
		{
			public int FirstArcFid;
			public bool FirstArcIsStart;
			public int SecondArcFid;
			public bool SecondArcIsStart;
			public bool DefinitelyNeeded;

			public SimpleNodeConnectivity()
			{
				FirstArcFid = -1;
				FirstArcIsStart = false;
				SecondArcFid = -1;
				SecondArcIsStart = false;
				DefinitelyNeeded = false;
			}
		}
		/// <summary>
		/// One intersection as seen from one of its two lines. LineIndex is the owning line, and
		/// IsAIntersection selects which PointOnPolyline gives the position along that owner. Every
		/// raw intersection is stored twice, once for each line.
		/// </summary>
		private struct OwnedLineIntersection : IEquatable<OwnedLineIntersection>
		{
			public int LineIndex;
			public int OtherLineIndex;
			public bool IsAIntersection;
			public LineIntersection Intersection;

			public Point Point => Intersection.Point;

			/// <summary>
			/// Orders intersections by their position along the owning line, so that a sorted list
			/// runs from the line's start to its end.
			/// </summary>
			public class Comparer : IComparer<OwnedLineIntersection>
			{
				Int32 IComparer<OwnedLineIntersection>.Compare(OwnedLineIntersection x, OwnedLineIntersection y)
				{
					return PointOnPolyline.Compare(x.GetPOP(), y.GetPOP());
				}
			}

			public PointOnPolyline GetPOP()
			{
				if (!IsAIntersection)
				{
					return Intersection.BIntersection;
				}

				return Intersection.AIntersection;
			}
			public PointOnPolyline GetOtherPOP()
			{
				if (!IsAIntersection)
				{
					return Intersection.AIntersection;
				}

				return Intersection.BIntersection;
			}

			/// <summary>
			/// Equality compares the owner, the other line and the intersection; IsAIntersection
			/// takes no part.
			/// </summary>
			public bool Equals(OwnedLineIntersection other)
			{
				return LineIndex == other.LineIndex &&
				       OtherLineIndex == other.OtherLineIndex &&
				       Intersection.Equals(other.Intersection);
			}

			/// <summary>
			/// Lets an OwnedLineIntersection be passed straight to addNode as a Point.
			/// </summary>
			public static implicit operator Point(OwnedLineIntersection owli)
			{
				return owli.Point;
			}
		}

		// this method ASSUMES you're importing lines that have already been subdivided.
		// otherwise, use ImportPolylinesOrPolygons_Tin?
		public static void ImportPolylinesAsArcs(this Topology topo, IList<Polyline> importLines, TopologyImportOptions opts)
		{
			// All indices used later (intersection line indices, reverseLookup keys, the main
			// loop) refer to this filtered list, not to importLines.
			var lines = new List<Polyline>(importLines.Count);
			// The union of the kept lines' extents sizes the node spatial index built below.
			Extent lineExtent = Extent.NullExtent;

			foreach (var line in importLines)
			{
				if (line.Length >= opts.MinimumArcLength)
				{
					lines.Add(line);
					lineExtent = lineExtent.Union(line.Extent);
				}
			}

			var intersections = PolylineCollection.GetAllIntersections(lines, null, true, fragmentLines: false);

			// Maps a line index to the intersections lying on that line; lines with no
			// intersections get no entry, which the main loop treats as floating.
			var reverseLookup = new Dictionary<int, List<OwnedLineIntersection>>();

			List<OwnedLineIntersection> getForIndex(int idx)
			{
				if (!reverseLookup.TryGetValue(idx, out var result))
				{
					result = new List<OwnedLineIntersection>();
					reverseLookup[idx] = result;
				}

				return result;
			}

			// Each intersection is registered on both of its lines, and IsAIntersection records
			// which side's position belongs to each owner.
			foreach (var intersection in intersections)
			{
				var ownedA = getForIndex(intersection.APolylineIndex);
				var ownedB = getForIndex(intersection.BPolylineIndex);

				ownedA.Add(new OwnedLineIntersection()
				{
					Intersection = intersection.Intersection,
					IsAIntersection = true,
					LineIndex = intersection.APolylineIndex,
					OtherLineIndex = intersection.BPolylineIndex
				});
				ownedB.Add(new OwnedLineIntersection()
				{
					Intersection = intersection.Intersection,
					IsAIntersection = false,
					LineIndex = intersection.BPolylineIndex,
					OtherLineIndex = intersection.APolylineIndex
				});
			}

			var comparer = new OwnedLineIntersection.Comparer();

			// The cutting loop relies on this sort: consecutive entries bound consecutive,
			// non-overlapping pieces of the line.
			foreach (var lineIntersections in reverseLookup.Values)
			{
				lineIntersections.Sort(comparer);
			}

			// Every time there is two arcNodes, merge onto one arcNode and mask the other one

			// PostMergeArcs - if the arc that is removed creates a "free segment" where both arcs are connected to the same node, complete the merge.

			var nodeConnectivity = new List<SimpleNodeConnectivity>(lines.Count * 2);

			// Fills the first free slot of the node. A third arc end, or a second end belonging to
			// the same arc as the first, marks the node as needed.
			void attachArcToSimpleNode(int nodeFid, int arcIdx, bool isStart)
			{
				var nc = nodeConnectivity[nodeFid];
				if (nc.FirstArcFid == -1)
				{
					nc.FirstArcFid = arcIdx;
					nc.FirstArcIsStart = isStart;
				}
				else if (nc.SecondArcFid == -1)
				{
					nc.SecondArcFid = arcIdx;
					nc.SecondArcIsStart = isStart;
					if (nc.FirstArcFid == nc.SecondArcFid)
					{
						nc.DefinitelyNeeded = true;
					}
				}
				else
				{
					nc.DefinitelyNeeded = true;
				}

				// The List indexer returns a copy of the struct, so the changed copy has to be
				// written back or the update is lost.
				nodeConnectivity[nodeFid] = nc;
			}

			// Collects the line's vertices lying strictly between popA and popB as the arc's
			// interior points; the node points supply the ends. For example, popA on segment 2 at
			// fraction 0.5 and popB on segment 5 at fraction 0.3 give vertices 3 to 5. If popA's
			// fraction were 0.9995, vertex 3 would already be the start node, so idx0 becomes 4.
			int makeArc(Polyline pl, PointOnPolyline popA, PointOnPolyline popB, int startNodeFid,
				int endNodeFid)
			{
				int idx0 = popA.SegmentIndex + 1;
				int idx1 = popB.SegmentIndex;

				// if one of them already got a vertice inserted, there's no need to re-insert it again. 
				if (popA.Fraction == 1 || popA.Fraction >= opts.NodeSnapToVerticeFraction)
				{
					idx0 += 1;
				}

				if (popB.Fraction == 0 || popB.Fraction <= 1 - opts.NodeSnapToVerticeFraction)
				{
					idx1 -= 1;
				}

				// pts is null when no vertex lies between the two positions.
				var pts = idx1 >= idx0 ? pl.GetRange(idx0, idx1 - idx0 + 1) : null;

				// A loop with fewer than two interior vertices has no area. The method returns -1
				// without adding an arc or attaching it to any node.
				if (startNodeFid == endNodeFid)
				{
					if (pts is null || pts.Count == 0 || pts.Count == 1)
					{
						// abort! this is a self-loop that won't contain anything.
						return -1;
					}
				}

				topo.AddArc(startNodeFid, endNodeFid, pts, out int arcFid);

				// Both ends are registered so the post-merge pass knows which arcs meet at each
				// node. A closed loop registers twice on the same node and so marks that node as
				// needed.
				attachArcToSimpleNode(startNodeFid, arcFid, true);
				attachArcToSimpleNode(endNodeFid, arcFid, false);

				return arcFid;
			}

			var ptsSpatialIndex = new SpatialIndex<int>(lineExtent, 4096);

			// The query box is centred on pt and is twice the snap distance wide and high, so it
			// covers the whole snap circle. The exact distance test then keeps the first
			// qualifying node in index order, which is not necessarily the nearest one.
			bool tryFindNode(Point pt, out int nodeFid)
			{
				nodeFid = -1;

				// can't know how big unit they're using, so pad it out.
				var queryBounds = Extent.CenteredOn(pt, opts.NodeSnapToNodeDistance * 2, opts.NodeSnapToNodeDistance * 2);
				var elements = ptsSpatialIndex.GetElements(queryBounds);
				if (elements is null || elements.Count == 0)
					return false;

				for (int i = 0; i < elements.Count; i++)
				{
					int nodeIdx = elements[i];
					var nodePt = topo.Nodes[nodeIdx].Point;
					if (nodePt.DistanceTo(pt) < opts.NodeSnapToNodeDistance)
					{
						nodeFid = nodeIdx;
						return true;
					}
				}

				return false;
			}

			// Do not ever call this multiple times after checking if a node exists for this point
			// risk of adding extra nodes. 
			int addNode(Point pt, out int nodeFid)
			{
				if (!tryFindNode(pt, out nodeFid))
				{
					nodeConnectivity.Add(new SimpleNodeConnectivity());
					topo.AddNode(pt, out nodeFid);
					ptsSpatialIndex.Add(pt, nodeFid);
				}

				return nodeFid;
			}

			for (int lineIdx = 0; lineIdx < lines.Count; lineIdx++)
			{
				var line = lines[lineIdx];

				List<OwnedLineIntersection> lineIntersections = null;
				reverseLookup.TryGetValue(lineIdx, out lineIntersections);

				if (lineIntersections == null || lineIntersections.Count == 0)
				{
					// there are no arcs that cross this one. 
					if (opts.RemoveFloatingArcs)
					{
						continue;
					}

					// this is a floating arc.
					addNode(line[0], out var startNodeFid);
					addNode(line[line.Count - 1], out var endNodeFid);

					makeArc(line, line.FirstPointOnPolyline(), line.LastPointOnPolyline(), startNodeFid, endNodeFid);
				}
				else
				{
					// there are arcNodes that intersect this line.
					int curNodeFid = -1;

					var pointA = lineIntersections[0];
					if (!opts.RemoveHangingArcs)
					{
						// When the first intersection is not at the line's first vertex, a leading
						// arc is emitted from the start vertex to it, and its end node becomes the
						// start of the next arc.
						if (!pointA.GetPOP().IsStart(opts.NodeSnapToVerticeFraction))
						{
							// A has an intersection with other lines, but it's not at the start. so there's an unattached bit. 
							addNode(line[0], out var line0NodeFid);
							addNode(pointA, out var ptANodeFid);
							makeArc(line, line.FirstPointOnPolyline(), pointA.GetPOP(), line0NodeFid, ptANodeFid);
							curNodeFid = ptANodeFid;
						}
					}

					// Each consecutive pair of sorted intersections bounds one arc. curNodeFid
					// carries the end node forward, so the next arc starts at exactly the same
					// node without a second snap lookup.
					for (int i = 0; i < lineIntersections.Count - 1; i++)
					{
						var curPoint = lineIntersections[i];
						var nextPoint = lineIntersections[i + 1];

						int startNodeFid = curNodeFid == -1 ? addNode(curPoint, out _) : curNodeFid;

						addNode(nextPoint, out var endNodeFid);

						makeArc(line, curPoint.GetPOP(), nextPoint.GetPOP(), startNodeFid, endNodeFid);

						curNodeFid = endNodeFid;
					}

					var lastPoint = lineIntersections[lineIntersections.Count - 1];

					if (!opts.RemoveHangingArcs)
					{
						if (!lastPoint.GetPOP().IsEnd(line.SegmentCount, opts.NodeSnapToVerticeFraction))
						{
							// curNodeFid is still -1 here only when there is a single intersection
							// and no leading arc; pointA is then the same entry as lastPoint.
							if (curNodeFid == -1)
							{
								addNode(pointA, out curNodeFid);
							}

							addNode(line[line.Count - 1], out var lineLastNodeFid);
							makeArc(line, lastPoint.GetPOP(), line.LastPointOnPolyline(), curNodeFid, lineLastNodeFid);
						}
					}
				}
			}

			// Nodes and arcs are only collected here and removed after the loop, so fids used by
			// later iterations still refer to the same objects.
			var removedNodes = new HashSet<int>();
			var removedArcs = new HashSet<int>();

			for (int nodeIdx = nodeConnectivity.Count - 1; nodeIdx >= 0; nodeIdx--)
			{
				var node = nodeConnectivity[nodeIdx];

				if (node.DefinitelyNeeded)
					continue;

				// A node with no arc ends arises, for example, when makeArc aborted a degenerate
				// loop after both of its nodes had been added.
				if (node.FirstArcFid == -1)
				{
					// invalid state.
					removedNodes.Add(nodeIdx);
				}
				else if (node.SecondArcFid == -1)
				{
					// this is hanging node, leave it in.
					continue;
				}
				else if (opts.PostMergeArcs)
				{
					// merge onto the earlier arc. 

					int mergeArcFid = node.FirstArcFid;
					bool mergeOnArcIsStart = node.FirstArcIsStart;
					int removeArcFid = node.SecondArcFid;
					bool removeArcIsStart = node.SecondArcIsStart;

					var armA = topo.Arcs[removeArcFid];

					// The far node of the arc being removed must now refer to the surviving arc.
					// For example, arc 4 ends at node 7, and arc 9 runs from node 7 to node 8.
					// Node 8's slot for arc 9 becomes arc 4. If node 8's other slot already held
					// arc 4, that arc now loops at node 8, so node 8 is marked as needed.
					int nextNodeFid = armA.StartNode == nodeIdx ? armA.EndNode : armA.StartNode;

					var nextNode = nodeConnectivity[nextNodeFid];
					if (!nextNode.DefinitelyNeeded)
					{
						if (nextNode.FirstArcFid == removeArcFid)
						{
							nextNode.FirstArcFid = mergeArcFid;
							nextNode.FirstArcIsStart = mergeOnArcIsStart;
						}
						else if (nextNode.SecondArcFid == removeArcFid)
						{
							nextNode.SecondArcFid = mergeArcFid;
							nextNode.SecondArcIsStart = mergeOnArcIsStart;
						}

						if (nextNode.FirstArcFid == nextNode.SecondArcFid)
						{
							nextNode.DefinitelyNeeded = true;
						}

						nodeConnectivity[nextNodeFid] = nextNode;
					}

					// we know that we need to remove this node, so remember to do that.
					topo.MergeArcs(nodeIdx, mergeArcFid, removeArcFid, mergeOnArcIsStart, removeArcIsStart);
					removedNodes.Add(nodeIdx);
					removedArcs.Add(node.SecondArcFid);
				}
			}

			topo.RemoveNodes(removedNodes);

			// Highest fid first, so that if a removal renumbers later arcs, the fids still waiting
			// to be removed are unaffected.
			foreach (var removedArcFid in removedArcs.OrderDescending())
			{
				topo.RemoveArc(removedArcFid);
			}

			// Exceptions from TryFixInvalidStates and Complete are caught and ignored, and the
			// method returns with whatever topology state was reached.
			try
			{
				topo.TryFixInvalidStates();
			}
			catch (Exception)
			{

			}

			try
			{
				topo.Complete();
			}
			catch (Exception)
			{

			}
		}

		#endregion

		/// <summary>
		/// A TIN point index paired with a triangle index that serves as a starting hint for edge
		/// lookups. Equality and hashing use only the point, so a set holds at most one entry per
		/// TIN point, whichever triangle it was reached through.
		/// </summary>
		private struct TrianglePointPair
		{
			public int TriangleIndex;
			public int PointIndex;

			public TrianglePointPair(int ptIdx, int triIdx)
			{
				TriangleIndex = triIdx;
				PointIndex = ptIdx;
			}

			public static TrianglePointPair Null = new TrianglePointPair(-1, -1);

			public bool IsNull()
			{
				return TriangleIndex == -1 && PointIndex == -1;
			}

			public class Comparer : IEqualityComparer<TrianglePointPair>
			{
				bool IEqualityComparer<TrianglePointPair>.Equals(TrianglePointPair x, TrianglePointPair y)
				{
					return x.Equals(y);
				}

				int IEqualityComparer<TrianglePointPair>.GetHashCode(TrianglePointPair obj)
				{
					return obj.PointIndex;
				}
			}

			// Dictionary only cares about point index (nodes).
			public override int GetHashCode()
			{
				return PointIndex;
			}

			public override bool Equals([NotNullWhen(true)] object? obj)
			{
				TrianglePointPair other;
				if (obj is TrianglePointPair tpp)
				{
					other = tpp;
				}
				else
				{
					return false;
				}

				return PointIndex == other.PointIndex;
			}

			public bool Equals(TrianglePointPair other)
			{
				return this.PointIndex == other.PointIndex;
			}
		}

		/// <summary>
		/// A TIN edge paired with the index into allLines of the breakline that constrains it.
		/// </summary>
		private struct ConstrainedEdge
		{
			public EdgeDefinition Edge;
			public int ConstrainedIndex;

			public ConstrainedEdge(EdgeDefinition edge, int constrainedIndex)
			{
				this.Edge = edge;
				this.ConstrainedIndex = constrainedIndex;
			}
		}

		/// <summary>
		/// AddedArcCount counts arcs appended beyond the starting count. NodeCountDelta is measured
		/// before surplus nodes are trimmed. RemovedArcFIDs lists, highest first, the pre-existing
		/// arcs that no traced stretch reused.
		/// </summary>
		public struct TinImportResult
		{
			public int AddedArcCount;
			public int NodeCountDelta;
			public List<int> RemovedArcFIDs;
		}

		/// <summary>
		/// Works in phases: it gathers existing and new lines, triangulates them (progress 0 to
		/// 50), seeds start nodes (50 to 65), traces arcs out of the nodes (65 to 100), and finally
		/// trims unused nodes and arcs.
		/// </summary>
		public static TinImportResult ImportPolylinesOrPolygons_Tin(this Topology topo, IReadOnlyList<Polyline> newLines,
			TopologyImportOptions opts, ProgressReporter? reporter = null)
		{
			reporter = reporter ?? ProgressReporter.None();

			var existingLines = topo.GetAllArcPolylines();

			if (!opts.RemoveCollinearInternalPoints)
			{
				throw new NotSupportedException();
			}

			// Existing arcs fill the first existingCt slots, so a breakline index below existingCt
			// is also read as that arc's fid when arcs are written back.
			Polyline[] allLines = new Polyline[newLines.Count + existingLines.Count];
			int existingCt = existingLines.Count;

			for (int i = 0; i < existingLines.Count; i++)
			{
				allLines[i] = existingLines[i];
			}

			for (int i = 0; i < newLines.Count; i++)
			{
				allLines[i + existingLines.Count] = newLines[i];
			}

			var ext = Extent.Union(allLines);

			// The tolerance scales with the square root of the combined extent's area: a 1000 by
			// 1000 extent gives 1000 × 1e-5 = 0.01.
			var def = new DelaunayTinFactory(new TriangulationParameters()
			{
				Tolerance = Math.Sqrt(ext.Area) * 1e-5,
				ConstrainedEdgeMode = ConstrainedEdgeMode.UseFirstConstraining
			});

			foreach (var line in allLines)
			{
				def.AddBreakline(line);
			}

			var tin = def.ComputeTIN(reporter.WithProgressModifier(0, 0.50f));


			// Maps a TIN point to its topology node fid and is filled lazily by
			// getSimpleNodeIndexForTpp.
			var tinPtToNodeMap = new Dictionary<int, int>();
			// Work set of node points that still have at least one constrained edge not yet used
			// to start or finish an arc.
			var nodesWithRemainingArcs = new HashSet<TrianglePointPair>();
			// Holds only the first edge of each traced arc and the edge arriving at its end node,
			// not the interior edges.
			var visitedConstrainedEdgesLeavingNodes = new HashSet<EdgeDefinition>();

			// Shared scratch lists. Each list returned by findAdjacentConstrainedEdges is
			// overwritten by the next call, so callers must use it before they query again.
			var constrainedEdgeScratchSpace = new List<ConstrainedEdge>();
			var fidScratchSpace = new List<int>();
			var edgeScratchSpace = new List<EdgeDefinition>();

			// Existing node fids are recycled in order. The first new node point overwrites node
			// 0's point, and AddNode is called only once all old nodes are reused; any old nodes
			// left over are removed at the end.
			int nextAvailableNode = 0;

			// Breakline indices already emitted as an arc. The first use of an existing arc's
			// index updates that arc in place, and any later use adds a new arc.
			var arcsAlreadyUsed = new HashSet<int>();
			int initialArcCount = topo.Arcs.Count;
			int initialNodeCount = topo.Nodes.Count;


			// Walks the edges around the point counter-clockwise, starting from the hint triangle,
			// and keeps only those the factory reports as constrained, in that order; stepForward
			// depends on the order.
			IList<ConstrainedEdge> findAdjacentConstrainedEdges(TrianglePointPair tpp,
				List<ConstrainedEdge>? scratchSpace = null)
			{
				List<EdgeDefinition> edges =
					tin.EdgesAroundPointCCW(tpp.PointIndex, tpp.TriangleIndex, edgeScratchSpace, fidScratchSpace);

				scratchSpace.Clear();
				var result = scratchSpace ?? new List<ConstrainedEdge>();

				foreach (var edge in edges)
				{
					var adjPtIdx = edge.APointIndex == tpp.PointIndex ? edge.BPointIndex : edge.APointIndex;
					if (def.IsConstrained(tpp.PointIndex, adjPtIdx, out var isConstrainedFromFirst,
						    out var constrainedIndex))
					{
						result.Add(new ConstrainedEdge(edge, constrainedIndex));
					}
				}

				return result;
			}

			// A point becomes an arc endpoint when it is already a node, when it has exactly one
			// constrained edge or more than two, or when its two constrained edges come from
			// different breaklines. Two edges from the same breakline form a pass-through vertex,
			// which counts only for a start node that the breakline Contains.
			bool isInterestingNode(TrianglePointPair tpp, bool isStartNode = false)
			{
				if (tinPtToNodeMap.ContainsKey(tpp.PointIndex))
				{
					return true;
				}

				var constrainedEdges = findAdjacentConstrainedEdges(tpp, constrainedEdgeScratchSpace);

				// == 1 = end node, or it's a closed cycle with no forks.
				if (constrainedEdges.Count == 1)
				{
					return true;
				}

				// capture looping nodes too
				if (constrainedEdges.Count > 2)
				{
					return true;
				}

				if (constrainedEdges.Count == 2)
				{
					int idx0 = constrainedEdges[0].ConstrainedIndex;
					int idx1 = constrainedEdges[1].ConstrainedIndex;

					if (idx0 == idx1)
					{
						// self-touching but doesn't self-cross
						if (isStartNode && allLines[idx0].Contains(tin.Points[tpp.PointIndex]))
						{
							// consider the start insignificant if the last point is a match.
							return true;
						}
					}
					else
					{
						// this is fork in the path, OR 2 lines touching each other at the end... 
						return true;
					}
				}


				return false;
			}

			// Takes the first constrained edge counter-clockwise, or the second if the first leads
			// back to prevPt. With a null prevPt, the first edge is always taken.
			TrianglePointPair stepForward(TrianglePointPair curPt, TrianglePointPair prevPt)
			{
				// always take the first edge that isn't going back the way we came
				// presumes that we don't have any edges touching anything but on an edge, but that 
				// would be invalid (pinched) geometry anyway. GIS/CAD don't produce that (A loop can touch an existing line,
				// but only at the start)
				var constrainedEdges = findAdjacentConstrainedEdges(curPt, constrainedEdgeScratchSpace);
				var nextPair = constrainedEdges[0].Edge;
				int nextIdx = nextPair.APointIndex == curPt.PointIndex ? nextPair.BPointIndex : nextPair.APointIndex;
				// The edge's A triangle becomes the lookup hint at the next point.
				int nextTriIdx = nextPair.ATriangleIndex;
				if (nextIdx == prevPt.PointIndex && !prevPt.IsNull())
				{
					nextPair = constrainedEdges[1].Edge;
					nextIdx = nextPair.APointIndex == curPt.PointIndex ? nextPair.BPointIndex : nextPair.APointIndex;
					nextTriIdx = nextPair.ATriangleIndex;
				}

				return new TrianglePointPair(nextIdx, nextTriIdx);
			}

			// Walks along the breakline until it reaches an endpoint-worthy point. If the walk
			// returns to tpp, the line is a ring with no such point, and the search falls back to
			// the first vertex of the constraining breakline, located in the TIN. The step cap is
			// twice the triangle count plus one; 50 triangles allow 100 checked steps before the
			// exception.
			TrianglePointPair findNearestNode(TrianglePointPair tpp, bool findLoopsAtFirst = false)
			{
				var previousPair = TrianglePointPair.Null;
				var currentPair = tpp;

				int maxIteration = tin.TriangleCount * 2 + 1;
				int iterationCt = 0;
				do
				{
					iterationCt += 1;
					if (iterationCt == maxIteration)
					{
						throw new Exception($"Find nearest node hit max iteration count.");
					}

					if (isInterestingNode(currentPair, findLoopsAtFirst))
					{
						return currentPair;
					}

					var nextPair = stepForward(currentPair, previousPair);

					previousPair = currentPair;
					currentPair = nextPair;
				} while (!currentPair.Equals(tpp));

				// there are no interesting nodes on this line. Look at a random line to find a chunk of arc
				var constrainedEdges = findAdjacentConstrainedEdges(tpp, constrainedEdgeScratchSpace);

				var containedInPolylineIdx = constrainedEdges[0].ConstrainedIndex;

				var containedInsideOf = allLines[containedInPolylineIdx];
				var containedPt = containedInsideOf[0];

				// Find the TPP of this point.
				int ptIdx = -1;
				tin.FindTriangleAndNearestPointIndex(containedPt, ref ptIdx, out int triIdx);

				return new TrianglePointPair(triIdx, ptIdx);
			}

			// Returns the first constrained edge around tpp, in counter-clockwise order, that has
			// not yet been used to leave or enter a node.
			bool findNextUnprocessedEdgeLeavingNode(TrianglePointPair tpp, out EdgeDefinition ed)
			{
				var constrainedEdges = findAdjacentConstrainedEdges(tpp, constrainedEdgeScratchSpace);
				for (int i = 0; i < constrainedEdges.Count; i++)
				{
					var edge = constrainedEdges[i].Edge;
					if (!visitedConstrainedEdgesLeavingNodes.Contains(edge))
					{
						ed = edge;
						return true;
					}
				}

				ed = EdgeDefinition.NullEdgeDefinition();
				return false;
			}

			// For example, with 3 old nodes the first three new points reuse fids 0 to 2 by moving
			// their points, and the fourth new point calls AddNode.
			int getSimpleNodeIndexForTpp(int ptIdx)
			{
				if (!tinPtToNodeMap.TryGetValue(ptIdx, out int nodeFid))
				{
					var pt = tin.Points[ptIdx];

					if (nextAvailableNode < topo.Nodes.Count)
					{
						topo.Nodes[nextAvailableNode].Point = pt;
						nodeFid = nextAvailableNode;
					}
					else
					{
						topo.AddNode(pt, out nodeFid);
					}

					tinPtToNodeMap.Add(ptIdx, nodeFid);

					nextAvailableNode++;
				}

				return nodeFid;
			}

			// remember to call this ANYWHERE you otherwise decide to center your start on an existing pt that may be on previously hit EdgeDefinitions. i.e.
			// find pt nearest other pt etc.
			void ensureNodeTrackingState(EdgeDefinition ed, TrianglePointPair pt, out IList<ConstrainedEdge> edgesAroundPt)
			{
				if (!ed.IsNull())
				{
					visitedConstrainedEdgesLeavingNodes.Add(ed);
				}

				var constrainedEdges = findAdjacentConstrainedEdges(pt, constrainedEdgeScratchSpace);

				int unvisitedCt = 0;
				foreach (var curEd in constrainedEdges)
				{
					if (!visitedConstrainedEdgesLeavingNodes.Contains(curEd.Edge))
					{
						unvisitedCt++;
					}
				}

				bool wasInNodesWithRemainingEdges = nodesWithRemainingArcs.Contains(pt);

				if (!wasInNodesWithRemainingEdges && unvisitedCt > 0)
				{
					nodesWithRemainingArcs.Add(pt);
				}
				else if (wasInNodesWithRemainingEdges && unvisitedCt == 0)
				{
					nodesWithRemainingArcs.Remove(pt);
				}

				edgesAroundPt = constrainedEdges;
			}

			// this method will find all of the points until the end of this arc,
			// and then will add this arc to all involved nodes. (it handles loops).
			void traceArcStartAtTpp(TrianglePointPair start, EdgeDefinition direction)
			{
				int simpleStartIdx = getSimpleNodeIndexForTpp(start.PointIndex);

				ensureNodeTrackingState(direction, start, out var startEdges);

				var ptsAlongArc = new List<Point>();

				int wentBadCt = 0;

				TrianglePointPair prev = start;
				var next = new TrianglePointPair(
					direction.APointIndex == start.PointIndex ? direction.BPointIndex : direction.APointIndex,
					direction.ATriangleIndex);

				var candArcNodes = new List<int>();
				while (!isInterestingNode(next, false))
				{
					candArcNodes.Add(next.PointIndex);

					wentBadCt += 1;
					if (wentBadCt == 100000)
					{
						throw new Exception($"Find nearest node hit max iteration count.");
					}

					var pt = tin.Points[next.PointIndex];

					// When the bearing into the previous point exactly equals the bearing out of
					// it, the previous point is replaced. Starting from the node (0,0), the points
					// (1,0) and then (2,0) leave only (2,0). The test uses exact double equality,
					// so points that are only nearly collinear are kept.
					bool ptNeedsRemoval = false;
					if (ptsAlongArc.Count > 0)
					{
						var prevPt = ptsAlongArc[ptsAlongArc.Count - 1];
						var segA = ptsAlongArc.Count == 1
							? new Segment(topo.Nodes[simpleStartIdx].Point, prevPt)
							: new Segment(ptsAlongArc[ptsAlongArc.Count - 2], prevPt);
						var segB = new Segment(prevPt, pt);

						ptNeedsRemoval = segA.Bearing == segB.Bearing;
					}

					if (ptNeedsRemoval)
					{
						ptsAlongArc[ptsAlongArc.Count - 1] = pt;
					}
					else
					{
						ptsAlongArc.Add(pt);
					}


					var newPrev = next;
					next = stepForward(next, prev);
					prev = newPrev;
				}

				int simpleEndIdx = getSimpleNodeIndexForTpp(next.PointIndex);

				// Applies the same collinearity test to the last interior point against the end
				// node.
				if (ptsAlongArc.Count > 0)
				{
					var prevPt = ptsAlongArc[ptsAlongArc.Count - 1];
					var segA = ptsAlongArc.Count == 1
						? new Segment(topo.Nodes[simpleStartIdx].Point, prevPt)
						: new Segment(ptsAlongArc[ptsAlongArc.Count - 2], prevPt);
					var segB = new Segment(prevPt, topo.Nodes[simpleEndIdx].Point);

					if (segA.Bearing == segB.Bearing)
					{
						ptsAlongArc.RemoveAt(ptsAlongArc.Count - 1);
					}
				}


				// update edges at end now.
				ensureNodeTrackingState(tin.FindEdge(next.PointIndex, prev.PointIndex, false), next, out var endEdges);

				// Send null instead of an empty list.
				if (ptsAlongArc.Count == 0)
				{
					ptsAlongArc = null;
				}

				// Besides the check, IsConstrained yields the index of the constraining breakline,
				// which is then used as the arc fid. An unconstrained starting edge throws.
				bool isArcAlreadyUsed = !def.IsConstrained(direction.APointIndex, direction.BPointIndex,
					out var isConstrainedFromFirst, out int arcFid);

				if (isArcAlreadyUsed)
				{
					throw new InvalidOperationException(
						"Adding an arc for an edge that isn't constrained?....");
				}

				bool isFirstUse = arcsAlreadyUsed.Add(arcFid);
				bool isExistingArc = arcFid < existingCt;

				// Indices from new lines are at or above existingCt, so they always add a new arc.
				// Extra pieces of a split existing arc copy its metadata row so that every piece
				// keeps the attributes.
				if (isFirstUse && isExistingArc)
				{
					// update the arc instead of adding it!
					topo.UpdateArc(arcFid, simpleStartIdx, simpleEndIdx, ptsAlongArc);
				}
				else
				{
					topo.AddArc(simpleStartIdx, simpleEndIdx, ptsAlongArc, out int newArcFid);

					if (isExistingArc)
					{
						// copying over data for arcs that get split
						topo.ArcMetadata.SetRow(newArcFid,
							(topo.ArcMetadata[arcFid].ItemArray)!.ToArray()!);
					}
				}
			}

			var progTask2 = reporter.WithProgressModifier(50, 0.15f);

			// Breakline indices already covered by a seeded node; lines met at such a node are
			// skipped rather than seeded again.
			var constrainedEdges = new HashSet<int>(allLines.Length);

			// this first step should really just be to identify intersections/nodes
			// based on the simplification of lines that are derived from the output of the delaunay tin...

			for (int lineIdx = 0; lineIdx < allLines.Length; lineIdx++)
			{
				progTask2.ReportProgressFraction((float)lineIdx / allLines.Length);
				if (constrainedEdges.Contains(lineIdx))
					continue;

				if (!def.FindConstrainedEdge(lineIdx, false, true, out var constrainedEdge))
				{
					// can happen due to doing dist test on extents
					continue;
				}

				var edgeDef = tin.FindEdge(constrainedEdge.Item1, constrainedEdge.Item2, false);

				// An edge whose point and triangle indices are both -1 is treated as not found.
				if (edgeDef.APointIndex != -1 || edgeDef.ATriangleIndex != -1)
				{
					var tppA = new TrianglePointPair(edgeDef.APointIndex, edgeDef.ATriangleIndex);

					tppA = findNearestNode(tppA, false);
					EdgeDefinition ea;
					if (findNextUnprocessedEdgeLeavingNode(tppA, out ea))
					{
						if (!ea.IsNull())
						{
							ensureNodeTrackingState(EdgeDefinition.NullEdgeDefinition(), tppA, out var edgesAroundPt);
							for (int i = 0; i < edgesAroundPt.Count; i++)
							{
								constrainedEdges.Add(edgesAroundPt[i].ConstrainedIndex);
							}
						}

					}
				}
			}

			var progTask3 = reporter.WithProgressModifier(65, 0.35f);

			// The watermark is the largest work-set size seen so far; with a maximum of 40 and 10
			// remaining, the progress fraction is 0.75.
			int maxWatermark = nodesWithRemainingArcs.Count;
			while (nodesWithRemainingArcs.Count != 0)
			{
				maxWatermark = Math.Max(nodesWithRemainingArcs.Count, maxWatermark);
				progTask3.ReportProgressFraction(1 - (float)nodesWithRemainingArcs.Count / (maxWatermark));
				// Each trace uses up its starting edge, which shrinks the pool of unused edges the
				// work set draws from.
				var first = nodesWithRemainingArcs.First();
				if (!findNextUnprocessedEdgeLeavingNode(first, out var edgeDef))
				{
					throw new Exception("Node is supposed to still have remaining attached arcs, but couldn't find one.");
				}

				traceArcStartAtTpp(first, edgeDef);
			}

			var removedArcFIDs = new List<int>();

			// Measured before any pre-existing arcs are removed.
			int addedArcCt = topo.Arcs.Count - initialArcCount;
			// Holds the number of node fids actually used; every node at or beyond it is surplus
			// and is removed from the end.
			int startTopoArcCt = nextAvailableNode;
			int topoNodeCountDelta = topo.Nodes.Count - initialNodeCount;

			while (startTopoArcCt < topo.Nodes.Count)
			{
				topo.RemoveNode(topo.Nodes.Count - 1);
			}

			// remove the extra arcs (if any exist)
			var isAlreadyUsedFlag = new bool[topo.Arcs.Count];
			foreach (var usedArcFid in arcsAlreadyUsed)
			{
				isAlreadyUsedFlag[usedArcFid] = true;
			}

			for (int i = topo.Arcs.Count - 1; i >= 0; i--)
			{
				bool alreadyUsed = isAlreadyUsedFlag[i];

				if (i < initialArcCount && !alreadyUsed)
				{
					removedArcFIDs.Add(i);
					topo.RemoveArc(i);
				}
			}

			return new TinImportResult()
			{
				AddedArcCount = addedArcCt,
				NodeCountDelta = topoNodeCountDelta,
				RemovedArcFIDs = removedArcFIDs
			};
		}

	}
}
