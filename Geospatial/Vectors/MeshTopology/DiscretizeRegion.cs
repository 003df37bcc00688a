/*
 * Places nodes along the four sides of a quad cell of a ConceptualMesh so that opposite sides get
 * the same number of nodes, lined up across the cell. Apply handles the pairs 0/2 and 1/3 in turn.
 * Where a neighbouring side is skewed, it joins that neighbour onto the pair or extends the pair
 * to the cell edge. It then calls DiscretizeParallel, which reverses the second side so both run
 * the same way and works through three steps. MatchParallelNodes merges both sides' fixed nodes by
 * their along-side unit coordinate, SmoothNodes spreads the projected free nodes, and
 * FillViaContours steps between matched pairs by the size function. Each side's progress lives in
 * a DiscretizeState, and the finished nodes go back to the mesh through UpdateNodes.
 */
using Geospatial.GIS;
using Geospatial.Transformers;

namespace Geospatial.Vectors.MeshTopology
{
	/// <summary>
	/// Contains methods to take a region bounded by 4 polylines and
	/// populate it with nodes to match a provided SizeFunction.
	/// Opposing sides are discretized in parallel so that their nodes
	/// line up across the region.
	/// </summary>
	public class DiscretizeRegion
	{
		/// <summary>
		/// Mesh whose cell sides are read and whose arcs receive the new nodes; set once at
		/// construction.
		/// </summary>
		private ConceptualMesh conceptualMesh;

		/// <summary>
		/// Size mesh produced as a by-product of inferring size functions in Apply(cIdx); the other
		/// overloads leave it unchanged.
		/// </summary>
		public SizeMesh lastSizeMesh;

		/// <summary>
		/// Passed to both UpdateNodes calls in Apply.
		/// </summary>
		bool setArcsToDiscretized = true;

		public DiscretizeRegion(ConceptualMesh cmesh)
		{
			this.conceptualMesh = cmesh;
		}

		/// <summary>
		/// Infers the size functions of the cell and discretizes its sides
		/// </summary>
		/// <param name="cIdx"></param>
		public void Apply(int cIdx)
		{
			// Construct a transform matching the cell
			QuadTransformLaplacian transform = conceptualMesh.GetQuadTransform(cIdx);
			// Infers one size function per direction from the cell and its transform; the size
			// mesh comes back through lastSizeMesh.
			QuadSizeFunction.InferSizeFunctions(conceptualMesh, cIdx, transform,
				out ISizeFunction sizeNS, out ISizeFunction sizeEW, out lastSizeMesh, false);
			Apply(cIdx, transform, sizeNS, sizeEW);
		}
		/// <summary>
		/// Uses caller-supplied size functions but still derives the transform from the cell.
		/// </summary>
		public void Apply(int cIdx, ISizeFunction sizeNS, ISizeFunction sizeEW)
		{
			QuadTransformLaplacian transform = conceptualMesh.GetQuadTransform(cIdx);
			Apply(cIdx, transform, sizeNS, sizeEW);
		}
		/// <summary>
		/// Coord 0 pairs sides 0 and 2 with sizeEW and x-aligned unit coordinates; coord 1 pairs
		/// sides 1 and 3 with sizeNS. Only this overload sets onlyRefine; the others take the
		/// default true.
		/// </summary>
		public void Apply(int cIdx, ISpatialTransformer transform, ISizeFunction sizeNS, ISizeFunction sizeEW, bool onlyRefine = true)
		{
			PatchCommon patch = new(conceptualMesh, cIdx);
			patch.result = new();
			patch.skewMethod = PatchSide.SkewMethod.IgnoreSkew;
			patch.SetSides();
			// Reorders the sides to match the transform's axes, which the index arithmetic below
			// depends on.
			PatchSide.RotateToMatchTransform(patch.Sides, transform);
			for (int coord = 0; coord < 2; coord++)
			{
				PatchSide sideA = patch.Sides[coord];
				PatchSide sideB = patch.Sides[coord + 2];
				bool isXAligned = coord == 0;

				// the side adjacent at the start of sideA
				int before = (coord + 3) % 4;
				// A skewed neighbour at the start of sideA. A positive skew lengthens the start of
				// sideA and a negative skew lengthens the end of sideB. When SkewMatchesAdjacent
				// holds, the neighbour's geometry is joined onto a copy, so patch.Sides keeps the
				// unjoined side. Otherwise ExtendSide adds one point at unit coordinate 0 to the
				// side object itself.
				if (patch.Sides[before].skewAngle > 0f)
				{
					if (HybridQuadPatch.SkewMatchesAdjacent(conceptualMesh, patch.Sides, before))
					{
						sideA = new PatchSide(sideA);
						sideA.Prepend(patch.Sides[before], false);
					}
					else
						ExtendSide(sideA, 0d, transform, isXAligned, true);
				}
				else if (patch.Sides[before].skewAngle < 0f)
				{
					if (HybridQuadPatch.SkewMatchesAdjacent(conceptualMesh, patch.Sides, before))
					{
						sideB = new PatchSide(sideB);
						sideB.Append(patch.Sides[before], false);
					}
					else
						ExtendSide(sideB, 0d, transform, isXAligned, false);
				}

				// the side adjacent at the end of sideA
				int after = coord + 1;
				// Mirror case at the far end of sideA, using unit coordinate 1: a negative skew
				// extends sideA's end and a positive skew extends sideB's start.
				if (patch.Sides[after].skewAngle < 0f)
				{
					if (HybridQuadPatch.SkewMatchesAdjacent(conceptualMesh, patch.Sides, after))
					{
						sideA = new PatchSide(sideA);
						sideA.Append(patch.Sides[after], false);
					}
					else
						ExtendSide(sideA, 1d, transform, isXAligned, false);
				}
				else if (patch.Sides[after].skewAngle > 0f)
				{
					if (HybridQuadPatch.SkewMatchesAdjacent(conceptualMesh, patch.Sides, after))
					{
						sideB = new PatchSide(sideB);
						sideB.Prepend(patch.Sides[after], false);
					}
					else
						ExtendSide(sideB, 1d, transform, isXAligned, true);
				}

				// nodesA and nodesB have equal length, because matching and filling each add
				// points to both sides together.
				DiscretizeParallel(sideA, sideB, coord == 0 ? sizeEW : sizeNS, isXAligned, transform,
					out List<Point> nodesA, out List<Point> nodesB);
				// A side whose own skew matches its neighbour is not written back; the nodes
				// computed for it are dropped here.
				if (!HybridQuadPatch.SkewMatchesAdjacent(conceptualMesh, patch.Sides, coord))
					sideA.UpdateNodes(conceptualMesh, nodesA, onlyRefine, setArcsToDiscretized);

				if (!HybridQuadPatch.SkewMatchesAdjacent(conceptualMesh, patch.Sides, coord + 2))
					sideB.UpdateNodes(conceptualMesh, nodesB, onlyRefine, setArcsToDiscretized);
			}
		}

		/// <summary>
		/// Run parallel discretizations on the sides 
		/// </summary>
		/// <param name="sideA">the "West" side</param>
		/// <param name="sideB">the "East" side</param>
		/// <param name="sizeFunction">the target seed size function</param>
		/// <param name="isXAligned"></param>
		/// <param name="transform">used to map from cartesian space to "stretched space"</param>
		public void DiscretizeParallel(PatchSide sideA, PatchSide sideB, ISizeFunction sizeFunction
			, bool isXAligned, ISpatialTransformer transform, out List<Point> nodesA, out List<Point> nodesB)
		{
			// The second side is cloned reversed so both polylines run the same way. Its result is
			// reversed back in place, so nodesB follows sideB's own order.
			List<PatchSide> sides = [sideA, sideB.CloneReversed()];
			DiscretizeParallel(sides, sizeFunction, isXAligned, transform, out var nodes);
			nodesA = nodes[0];
			nodesB = nodes[1];
			nodesB.Reverse();
		}

		/// <summary>
		/// Maps the chosen end point to unit space, replaces its along-side coordinate (X when
		/// isXAligned, else Y) with unitCoord, and maps it back. Example: with isXAligned and
		/// unitCoord 0, an end at unit (0.04, 0.1) becomes (0, 0.1). Smooth, Nodes and SidePieces
		/// all grow at the same end, with a null half-edge for the new segment, so piece indices
		/// stay aligned with the geometry.
		/// </summary>
		public void ExtendSide(PatchSide side, double unitCoord, ISpatialTransformer transform, bool isXAligned, bool atStart)
		{
			Point leftmost, rightmost;
			if (atStart)
			{
				leftmost = transform.ReverseTransform(side.Smooth.First());
			}
			else
			{
				leftmost = transform.ReverseTransform(side.Smooth.Last());
			}
			if (isXAligned)
				leftmost.X = unitCoord;
			else
				leftmost.Y = unitCoord;
			rightmost = transform.Transform(leftmost);
			if (atStart)
			{
				side.Smooth = [rightmost, .. side.Smooth];
				side.Nodes = [rightmost, .. side.Nodes];
				side.SidePieces.Insert(0, HalfEdge.NullHalfEdge);
			}
			else
			{
				side.Smooth = [.. side.Smooth, rightmost];
				side.Nodes = [.. side.Nodes, rightmost];
				side.SidePieces.Add(HalfEdge.NullHalfEdge);
			}
		}

		/// <summary>
		/// Run parallel discretizations across multiple sides 
		/// </summary>
		/// <param name="sides">the ordered sides (linked at endpoints)</param>
		/// <param name="sizeFunction">the target seed size function</param>
		/// <param name="isXAligned"></param>
		/// <param name="transform">used to map from cartesian space to "stretched space"</param>
		public void DiscretizeParallel(List<PatchSide> sides, ISizeFunction sizeFunction
			, bool isXAligned, ISpatialTransformer transform, out List<List<Point>> nodes)
		{
			double nodeRepulsion = 0.3; // [0..0.5) low value means weak repulsion
			// Matching returns equal-length node lists for both sides; filling then turns each
			// list into that side's points.
			var states = MatchParallelNodes(sides, sizeFunction, isXAligned, transform, nodeRepulsion);
			FillViaContours(states, sizeFunction, isXAligned, transform);

			nodes = new();
			for (int sideIdx = 0; sideIdx < states.Count; sideIdx++)
			{
				nodes.Add(states[sideIdx].RecoverNodes());
			}
		}

		/// <summary>
		/// Pairs the fixed nodes of two opposing sides, projecting a free node
		/// onto one side wherever the other side has a node without a partner.
		/// </summary>
		private List<DiscretizeState> MatchParallelNodes(List<PatchSide> sides, ISizeFunction sizeFunction
			, bool isXAligned, ISpatialTransformer transform, double nodeRepulsion)
		{
			double matchTolerance = 0.33; // fraction of the local size below which nodes are merged
			// The merge below walks exactly two input lists, so any other count is rejected.
			if (sides.Count != 2)
				throw new Exception("Not generalized beyond a pair of sides");

			// Puts the along-side unit coordinate in X and the across coordinate in Y, swapping
			// when the pair is not x-aligned, so the merge always compares X.
			Point ToUnitPerp(Point p)
			{
				Point unit = transform.ReverseTransform(p);
				if (isXAligned)
					return unit;
				return new Point(unit.Y, unit.X);
			}

			// The second state gets orientation 1, which the state XORs with each piece's
			// orientation when it reads face skew angles.
			List<DiscretizeState> states = [new(sides[0], ToUnitPerp, 0), new(sides[1], ToUnitPerp, 1)];
			List<DiscNodeState> southInput = states[0].nodes;
			List<DiscNodeState> northInput = states[1].nodes;
			// Merged results; both start with their side's first node, so the start points pair
			// with each other.
			List<DiscNodeState> southNodes = [];
			List<DiscNodeState> northNodes = [];
			southNodes.Add(southInput.First());
			northNodes.Add(northInput.First());
			int southIdx = 1;
			int northIdx = 1;

			void TakeSouth()
			{
				southNodes.Add(southInput[southIdx]);
				southIdx++;
			}
			void TakeNorth()
			{
				northNodes.Add(northInput[northIdx]);
				northIdx++;
			}
			// a free node on the south side matching the last north node
			DiscNodeState ProjectSouth()
			{
				// The partner takes the north node's unit coordinate and the south side's
				// interpolated across coordinate, is mapped to world space and snapped onto the
				// south polyline. It copies the preceding state of the next unconsumed south node
				// and is FREE with piece index -1, so SmoothNodes may move it.
				double unit = northNodes.Last().unitCoord;
				double perp = states[0].InterpPerpendicularCoord(unit);
				Point unitPerp = isXAligned ? new Point(unit, perp) : new Point(perp, unit);
				Point location = transform.Transform(unitPerp);
				PointOnPolyline pop = states[0].src.NearestPointOnPolyline(location);
				return new DiscNodeState(unit, perp, pop, southInput[southIdx].precedingState, ConstraintState.FREE, -1);
			}
			// a free node on the north side matching the last south node
			DiscNodeState ProjectNorth()
			{
				// Same as ProjectSouth with the sides swapped.
				double unit = southNodes.Last().unitCoord;
				double perp = states[1].InterpPerpendicularCoord(unit);
				Point unitPerp = isXAligned ? new Point(unit, perp) : new Point(perp, unit);
				Point location = transform.Transform(unitPerp);
				PointOnPolyline pop = states[1].src.NearestPointOnPolyline(location);
				return new DiscNodeState(unit, perp, pop, northInput[northIdx].precedingState, ConstraintState.FREE, -1);
			}

			// Each pass adds exactly one node to each result list, so both lists stay equal in
			// length; SmoothNodes and FillViaContours index both sides with one index and rely on
			// this.
			while (southIdx < southInput.Count && northIdx < northInput.Count)
			{
				// Both sides are at their final node, so the two ends pair up and the merge stops.
				if (southIdx + 1 == southInput.Count && northIdx + 1 == northInput.Count)
				{
					TakeSouth();
					TakeNorth();
					break;
				}
				// One side has only its end left, so the other side's nodes are taken one per
				// pass, each with a projected partner, until that side also reaches its end.
				if (southIdx + 1 == southInput.Count)
				{
					TakeNorth();
					southNodes.Add(ProjectSouth());
				}
				else if (northIdx + 1 == northInput.Count)
				{
					TakeSouth();
					northNodes.Add(ProjectNorth());
				}
				else if (southInput[southIdx].unitCoord < northInput[northIdx].unitCoord)
				{
					TakeSouth();
					DiscNodeState projected = ProjectNorth();
					if (southInput[southIdx].unitCoord <= northInput[northIdx].unitCoord)
						northNodes.Add(projected);
					else
					{
						double dist = northInput[northIdx].pop.Point.DistanceTo(projected.pop.Point);
						double scale = northInput[northIdx].getScale(sizeFunction);
						if (northInput[northIdx].precedingState == FaceDiscretizationState.FIXED
							|| dist < matchTolerance * scale)
							TakeNorth();
						else
							northNodes.Add(projected);
					}
				}
				else
				{
					// Mirror of the branch above; ties in unit coordinate also land here.
					TakeNorth();
					DiscNodeState projected = ProjectSouth();
					if (northInput[northIdx].unitCoord <= southInput[southIdx].unitCoord)
						southNodes.Add(projected);
					else
					{
						double dist = southInput[southIdx].pop.Point.DistanceTo(projected.pop.Point);
						double scale = southInput[southIdx].getScale(sizeFunction);
						if (southInput[southIdx].precedingState == FaceDiscretizationState.FIXED
							|| dist < matchTolerance * scale)
							TakeSouth();
						else
							southNodes.Add(projected);
					}
				}
			}
			// The merged lists replace the input lists.
			states[0].nodes = southNodes;
			states[1].nodes = northNodes;
			SmoothNodes(states, sizeFunction, nodeRepulsion);
			return states;
		}

		/// <summary>
		/// Pushes free nodes apart along their polyline when they sit closer
		/// than a fraction of the local size to a neighbour.
		/// </summary>
		private void SmoothNodes(List<DiscretizeState> states, ISizeFunction sizeFunction, double nodeRepulsion)
		{
			// Only projected nodes are FREE, so fixed input nodes never move; the end nodes fall
			// outside the loop range as well.
			bool Nudgeable(DiscretizeState state, int nodeIdx)
				=> state.nodes[nodeIdx].nodeState == ConstraintState.FREE;

			for (int sideIdx = 0; sideIdx < 2; sideIdx++)
			{
				DiscretizeState state = states[sideIdx];
				// Cumulative-length cache passed by ref to DistanceAlongFast and reused across the
				// passes on this side.
				double[] segDistances = null;
				// At most five passes; stops early after a pass that moves nothing.
				for (int iter = 0; iter < 5; iter++)
				{
					bool moved = false;
					// Uses the first side's count for both sides, which holds because merging
					// keeps the lists equal.
					for (int nodeIdx = 1; nodeIdx < states[0].nodes.Count - 1; nodeIdx++)
					{
						if (!Nudgeable(state, nodeIdx))
							continue;
						double scale = state.nodes[nodeIdx].getScale(sizeFunction);
						double prevDist = state.src.DistanceAlongFast(state.nodes[nodeIdx - 1].pop, ref segDistances);
						double hereDist = state.src.DistanceAlongFast(state.nodes[nodeIdx].pop, ref segDistances);
						double nextDist = state.src.DistanceAlongFast(state.nodes[nodeIdx + 1].pop, ref segDistances);
						double gapBefore = hereDist - prevDist;
						double gapAfter = nextDist - hereDist;
						// Gaps are arc lengths along the polyline; a node with both gaps above
						// nodeRepulsion times its local size is left alone.
						if (gapBefore > scale * nodeRepulsion && gapAfter > scale * nodeRepulsion)
							continue;

						double shift;
						// With room for both minimum gaps, the node moves away from its nearer
						// neighbour until that gap equals the minimum. With size 10 and repulsion
						// 0.3 the minimum is 3, so gaps 1 and 8 shift by +2 to become 3 and 6.
						// Without that room the node is centred: gaps 1 and 3 shift by +1 to
						// become 2 and 2.
						if (gapBefore + gapAfter > 2d * nodeRepulsion * scale)
						{
							if (gapBefore > gapAfter)
								shift = -(scale * nodeRepulsion - gapAfter);
							else
								shift = scale * nodeRepulsion - gapBefore;
						}
						else
						{
							// not enough room, center the node
							shift = gapAfter - (gapBefore + gapAfter) / 2d;
						}
						if (Math.Abs(shift) < 1e-10)
							continue;
						// UpdatePop clears the cached size and sets the unit coordinates to NaN.
						state.nodes[nodeIdx].UpdatePop(state.src.PointAtDistance(hereDist + shift));
						moved = true;
					}
					if (!moved)
						break;
				}
				// Recomputes unit coordinates for the moved nodes from their new positions.
				foreach (DiscNodeState node in state.nodes)
				{
					if (double.IsNaN(node.unitCoord))
						node.UpdateUnitPerp(state.ToUnitPerp(node.pop.Point));
				}
			}
		}

		/// <summary>
		/// Fills the gaps between matched nodes with intermediate nodes placed
		/// along shared contours of the unit coordinate.
		/// </summary>
		private void FillViaContours(List<DiscretizeState> states, ISizeFunction sizeFunction
			, bool isXAligned, ISpatialTransformer transform)
		{
			// nodeIdx advances only when a matched pair is emitted; every other pass inserts one
			// intermediate point per side and measures again from it.
			int nodeIdx = 1;
			int nodeCount = states[0].nodes.Count;
			while (nodeIdx < nodeCount)
			{
				bool reachesFixed = false;
				double steps;
				for (int sideIdx = 0; sideIdx < states.Count; sideIdx++)
				{
					DiscretizeState state = states[sideIdx];
					state.nextNode = state.nodes[nodeIdx].pop;
					state.nextUnitCoord = state.nodes[nodeIdx].unitCoord;
					reachesFixed = reachesFixed || state.nodes[nodeIdx].precedingState == FaceDiscretizationState.FIXED;
					double[] segDistances = state.segDistances;
					// Remaining distance is the arc length from the last emitted point to the
					// matched node; remaining steps is that distance divided by the size at the
					// last emitted point.
					double startDist = state.src.DistanceAlongFast(state.popLast, ref segDistances);
					double endDist = state.src.DistanceAlongFast(state.nextNode, ref segDistances);
					state.remainingDistance = endDist - startDist;
					double scale = state.AdjustedScale(state.prevPoint, nodeIdx - 1, sizeFunction);
					state.remainingSteps = state.remainingDistance / scale;
				}
				// Both sides share one step count, the rounded mean, so they gain points in pairs.
				// Example: 25 and 35 units with size 10 give 2.5 and 3.5, mean 3, so step lengths
				// of 8.33 and 11.67. Math.Round sends halves to even, so a mean of 2.5 gives 2.
				steps = Math.Round(0.5 * (states[0].remainingSteps + states[1].remainingSteps));
				// A target node after a fixed piece is reached in one step, so no points are added
				// inside pieces that are already discretized.
				if (reachesFixed)
					steps = 1d;

				// Emits the matched nodes themselves and moves to the next pair.
				if (steps <= 1d)
				{
					for (int sideIdx = 0; sideIdx < states.Count; sideIdx++)
					{
						PointOnPolyline next = states[sideIdx].nodes[nodeIdx].pop;
						states[sideIdx].dstPoints.Add(next);
					}
					nodeIdx++;
					continue;
				}

				// Places a candidate one step along each polyline from its last emitted point.
				for (int sideIdx = 0; sideIdx < states.Count; sideIdx++)
				{
					double stepLength = states[sideIdx].remainingDistance / steps;
					double[] segDistances = states[sideIdx].segDistances;
					double startDist = states[sideIdx].src.DistanceAlongFast(states[sideIdx].popLast, ref segDistances);
					states[sideIdx].dstPoints.Add(states[sideIdx].src.PointAtDistance(startDist + stepLength));
				}

				// align the new nodes to the average unit coordinate
				List<Point> unitPoints = states
					.Select(state => transform.ReverseTransform(state.prevPoint))
					.ToList();
				// Clamping to [0, 1] stops a candidate outside the unit square from pulling the
				// average outside it; only the along-side coordinate of the average is used.
				Point average = new(0.5 * (Clamp(unitPoints[0]) + Clamp(unitPoints[1])));
				for (int sideIdx = 0; sideIdx < states.Count; sideIdx++)
				{
					Point unitPoint = unitPoints[sideIdx];
					if (isXAligned)
						unitPoint.X = average.X;
					else
						unitPoint.Y = average.Y;
					// Each candidate keeps its own across coordinate, takes the shared along-side
					// one and is snapped back onto its polyline, so the new points on both sides
					// lie on one contour.
					Point target = transform.Transform(unitPoint);
					PointOnPolyline contourPop = states[sideIdx].src.NearestPointOnPolyline(target);
					double[] segDistances = states[sideIdx].segDistances;
					double contourDist = states[sideIdx].src.DistanceAlongFast(contourPop, ref segDistances);
					double nextDist = states[sideIdx].src.DistanceAlongFast(states[sideIdx].nextNode, ref segDistances);
					double remaining = nextDist - contourDist;
					double stepLength = states[sideIdx].remainingDistance / steps;
					// keep the contour point unless it crowds the next node
					if (!(remaining / stepLength < 0.5))
						states[sideIdx].dstPoints[^1] = contourPop;
				}

				// Each emitted point must lie strictly farther along its polyline than the one
				// before it; a contour point that snaps backwards ends the run with an exception.
				for (int sideIdx = 0; sideIdx < 2; sideIdx++)
				{
					double[] segDistances = states[sideIdx].segDistances;
					double prevDist = states[sideIdx].src.DistanceAlongFast(states[sideIdx].dstPoints[^2], ref segDistances);
					double lastDist = states[sideIdx].src.DistanceAlongFast(states[sideIdx].dstPoints[^1], ref segDistances);
					if (prevDist >= lastDist)
						throw new DynamicMeshException("Quad region may be too skewed. Check corners");
				}
			}

			// Limits each coordinate to [0, 1].
			static Point Clamp(Point input)
				=> new(Math.Min(1d, Math.Max(0d, input.X)), Math.Min(1d, Math.Max(0d, input.Y)));
		}

		/// <summary>
		/// A node on one side during matching. It holds its along-side and across unit coordinates,
		/// its place on the side polyline, the state of the piece before it, whether it may move,
		/// and its piece index, which is -1 for projected and first nodes.
		/// </summary>
		public class DiscNodeState
		{
			public double unitCoord;
			public double perpCoord;
			public PointOnPolyline pop;
			public readonly FaceDiscretizationState precedingState;
			public readonly ConstraintState nodeState;
			/// <summary>
			/// Cached size-function value; a negative value means the function has not been queried
			/// yet.
			/// </summary>
			public double scale;
			public readonly int precedingPieceIdx;

			public DiscNodeState(double unit, double perp, PointOnPolyline pop
				, FaceDiscretizationState faceState, ConstraintState nodeState, int pieceIdx)
			{
				unitCoord = unit;
				perpCoord = perp;
				this.pop = pop;
				precedingState = faceState;
				this.nodeState = nodeState;
				precedingPieceIdx = pieceIdx;
				scale = -1d;
			}

			public DiscNodeState(Point unitAndPerp, PointOnPolyline pop
				, FaceDiscretizationState faceState, ConstraintState nodeState, int pieceIdx)
				: this(unitAndPerp.X, unitAndPerp.Y, pop, faceState, nodeState, pieceIdx)
			{
			}

			/// <summary>
			/// Queries the size function at the node's point on first use and caches the result
			/// until UpdatePop.
			/// </summary>
			public double getScale(ISizeFunction sizeFunction)
			{
				if (scale < 0d)
					scale = sizeFunction.Query(pop.Point);
				return scale;
			}

			/// <summary>
			/// Moving a node drops its cached size and sets both unit coordinates to NaN until
			/// UpdateUnitPerp runs.
			/// </summary>
			public void UpdatePop(PointOnPolyline newPop)
			{
				pop = newPop;
				scale = -1d;
				unitCoord = double.NaN;
				perpCoord = double.NaN;
			}

			public void UpdateUnitPerp(Point unitPerp)
			{
				unitCoord = unitPerp.X;
				perpCoord = unitPerp.Y;
			}
		}

		/// <summary>
		/// Working state for one side: the side polyline, its length cache, the matched nodes, the
		/// emitted dstPoints and the values for the current gap that FillViaContours sets before it
		/// reads them.
		/// </summary>
		private class DiscretizeState
		{
			public Polyline src;
			public double[] segDistances;
			public double totLength;
			public List<PointOnPolyline> dstPoints;
			public List<DiscNodeState> nodes;
			public PointOnPolyline nextNode;
			public bool hasSkewFaces;
			public Func<Point, Point> ToUnitPerp;
			public double nextUnitCoord = double.NaN;
			public double remainingSteps = -1d;
			public double remainingDistance = double.NaN;

			/// <summary>
			/// Builds the input node list from the first polyline point, then, for each piece, the
			/// interior nodes of an already discretized piece and the piece's end point. Every node
			/// is snapped to the polyline and marked FIXED. An end node's preceding state is FIXED
			/// only when its piece is discretized.
			/// </summary>
			public DiscretizeState(PatchSide side, Func<Point, Point> ToUnitPerp, int regionOrient)
			{
				this.ToUnitPerp = ToUnitPerp;
				src = side.Smooth;
				segDistances = src.CumulativeSegmentLengths();
				totLength = segDistances.Last();
				dstPoints = [src.FirstPointOnPolyline()];
				Point unitPerp = ToUnitPerp(src.First());
				nodes = [new DiscNodeState(unitPerp, src.FirstPointOnPolyline()
					, FaceDiscretizationState.FIXED, ConstraintState.FIXED, -1)];

				hasSkewFaces = false;
				// Any real piece whose face has a nonzero half-arc angle, for the orientation seen
				// from this side, marks the side as skewed.
				foreach (HalfEdge piece in side.SidePieces)
				{
					if (piece.IsNull())
						continue;
					if (side.conceptualMesh.FaceHalfArcAngle[piece.fIdx][piece.orient ^ regionOrient] != 0f)
					{
						hasSkewFaces = true;
						break;
					}
				}

				for (int pieceIdx = 0; pieceIdx < side.SidePieces.Count; pieceIdx++)
				{
					bool isDiscretized = side.IsDiscretized(side.SidePieces[pieceIdx]);
					if (isDiscretized)
					{
						// interior nodes of an already discretized piece are kept
						Polyline pieceNodes = side.PieceNodes(pieceIdx);
						for (int j = 1; j < pieceNodes.Count - 1; j++)
						{
							PointOnPolyline pop = src.NearestPointOnPolyline(pieceNodes[j]);
							nodes.Add(new DiscNodeState(ToUnitPerp(pop.Point), pop
								, FaceDiscretizationState.FIXED, ConstraintState.FIXED, pieceIdx));
						}
					}
					Point pieceEnd;
					// A null piece added by ExtendSide has no geometry, so its end is the start of
					// the next piece, or the polyline's last point when it is the final piece.
					if (side.SidePieces[pieceIdx].IsNull())
					{
						if (pieceIdx + 1 == side.SidePieces.Count)
							pieceEnd = src.Last();
						else
							pieceEnd = side.PieceSmooth(pieceIdx + 1).First();
					}
					else
						pieceEnd = side.PieceSmooth(pieceIdx).Last();

					PointOnPolyline endPop = src.NearestPointOnPolyline(pieceEnd);
					unitPerp = ToUnitPerp(endPop.Point);
					nodes.Add(new DiscNodeState(unitPerp, endPop
						, isDiscretized ? FaceDiscretizationState.FIXED : FaceDiscretizationState.FREE
						, ConstraintState.FIXED, pieceIdx));
				}
			}

			/// <summary>
			/// Without skew faces the across coordinate is constant and equal to the first node's.
			/// Otherwise it is interpolated linearly between the input nodes around unitCoord,
			/// extrapolating from the first or last pair outside their range. Example: nodes at (0,
			/// 0), (0.5, 0.1) and (1, 0) give 0.05 at 0.25.
			/// </summary>
			public double InterpPerpendicularCoord(double unitCoord)
			{
				if (!hasSkewFaces)
					return nodes[0].perpCoord;
				int idx = 0;
				for (; idx < nodes.Count - 2; idx++)
				{
					if (unitCoord < nodes[idx + 1].unitCoord)
						break;
				}
				double frac = (unitCoord - nodes[idx].unitCoord) / (nodes[idx + 1].unitCoord - nodes[idx].unitCoord);
				return nodes[idx].perpCoord * (1d - frac) + nodes[idx + 1].perpCoord * frac;
			}

			public List<Point> RecoverNodes()
				=> dstPoints.Select(pop => pop.Point).ToList();

			public Point prevPoint => dstPoints.Last().Point;

			public PointOnPolyline popLast => dstPoints.Last();

			/// <summary>
			/// Size-function value at the given point.
			/// </summary>
			public double AdjustedScale(Point point, int nodeStart, ISizeFunction sizeFunction)
				=> sizeFunction.Query(point);
		}
	}
}
