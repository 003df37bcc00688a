using Geospatial.Vectors.MeshTopology;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using Utility.Logging;
using Utility.Memory;
using Utility.Progress;

namespace Geospatial.Vectors.Topology
{
	/// <summary>
	/// This file contains the meshing pipeline.
	/// </summary>
	public static partial class MeshExtensions
	{
		private static readonly ILogger _logger = LogHelper.GetLogger("MeshExtensions");
		/// <summary>
		/// This is readonly and true, so BuildMeshInternal's return-null branches never run. A
		/// failed region leaves a null slot and the loop moves on.
		/// </summary>
		public static readonly bool ContinueOnBadMeshgen = true;
		/// <summary>
		/// Build the conceptual mesh and the SlidingMesh except for the point positions.
		/// See <see cref="ConceptualMeshResult"/> for usage and error types.
		/// Regions will fail if they have no arcs or if invalid meshgen parameters are given.
		/// </summary>
		/// <param name="topo">The topology object.</param>
		/// <param name="cmesh">Output conceptual mesh.</param>
		/// <param name="slidingMesh">Output sliding mesh.</param>
		/// <param name="cache">Optional cache for storing SlidingMesh and retrieving the cached versions if needed.</param>
		/// <param name="reporter">Optional progress reporter.</param>
		/// <returns>The result of the meshing operation. May or may not have errors.</returns>
		public static ConceptualMeshResult BuildConceptualMeshAsSliding(this Topology topo, out ConceptualMesh cmesh, out SlidingMesh slidingMesh, ConceptualMeshCache cache = null,
			ProgressReporter reporter = null) {
			reporter = reporter ?? ProgressReporter.None();

			// first do global pass
			var sw = Stopwatch.StartNew();

			// do global pass with 5% of effort, leave last 3% for postprocessing
			ProgressReporter reporterA = reporter.WithProgressModifier(0, 0.05f);
			// The conceptual pass reports 0 to 100 into the first 5 percent, so its 70 shows as
			// 3.5 overall.
			ConceptualMeshResult res = BuildConceptualMesh(topo, out cmesh, reporterA);
			// Only cancellation nulls cmesh. On a plain failure below, cmesh is kept alongside the
			// errors in res.
			if (reporter.CancelRequested) {
				res.Success = false;
				cmesh = null;
				slidingMesh = null;
				return res;
			}
			sw.Stop();
			if (!res.Success) {
				_logger.LogDebug("Error building conceptual mesh");
				reporter?.ReportMessage("Failed to build conceptual mesh");

				slidingMesh = null;
				return res;
			}
			_logger.LogDebug("Conceptual mesh compute took {Elapsed}", sw.Elapsed);
			reporter?.ReportMessage("Built conceptual mesh");

			// One slot per completed region. Slots recovered from the cache are non-null and are
			// skipped by the parallel build.
			var meshes = new SlidingMesh[topo.CompletedRegions.Count];
			int recovCount = 0;
			if (cache != null) {
				recovCount = cache.Recover(topo, meshes);
				_logger.LogDebug("{Count} Sliding Meshes recovered from the cache.", recovCount);
			}
			// Region building fills 5 to 97 percent: region progress 50 reports 5 + 0.92 × 50 =
			// 51. The last points are set by hand below.
			ProgressReporter reporterB = reporter.WithProgressModifier(5, 0.92f);
			sw.Restart();
			BuildMeshInternal_Parallel(
				topo, cmesh, res, meshes, reporterB);
			if (reporter.CancelRequested) {
				res.Success = false;
				slidingMesh = null;
				return res;
			}

			sw.Stop();
			_logger.LogDebug("Building {Count} Sliding Meshes took {Elapsed}", meshes.Length - recovCount, sw.Elapsed);
			reporter?.ReportMessage("Generated region meshes");

			// update the cache
			if (cache != null) cache.Set(topo, meshes);
			// now patch together the mesh.

			int countValid = meshes.Count(sm => sm != null);

			// The cache has already been updated, including any null slots left by failed regions.
			// With no built region there is nothing to merge, and slidingMesh is null whatever
			// res.Success holds.
			if (countValid == 0) {
				slidingMesh = null;
				return res;
			}
			sw.Restart();
			slidingMesh = SlidingMesh.Merge(meshes);
			reporter.ReportProgress(97);
			// relax constraint mode just to see what happens if close
			// but don't worry too much about if it's wrong
			slidingMesh.RelaxConstraintMode();
			reporter.ReportProgress(98);
			reporter?.ReportMessage("Merged region meshes");

			// PostprocessGlobal may replace slidingMesh with a new instance, hence the ref.
			PostprocessGlobal(ref slidingMesh, cmesh, res);
			reporter.ReportProgress(99);
			reporter?.ReportMessage("Global postprocessing complete");

			sw.Stop();
			_logger.LogDebug("Merging {Count} Sliding Meshes took {Elapsed}", countValid, sw.Elapsed);

			return res;
		}
		public static ConceptualMeshResult BuildConceptualMesh(this Topology topo, out ConceptualMesh cmesh, out Mesh finalMesh, ConceptualMeshCache cache = null
			, ProgressReporter reporter = null) {
			var res = BuildConceptualMeshAsSliding(topo, out cmesh, out var meshes, cache, reporter);

			var sw = Stopwatch.StartNew();
			// finalMesh is null whenever no sliding mesh was produced, including on cancellation
			// and failure.
			finalMesh = meshes?.ToMesh();
			sw.Stop();
			reporter?.ReportProgress(100);
			_logger.LogDebug("Export sliding mesh took {Elapsed}", sw.Elapsed);
			reporter?.ReportMessage("Mesh generation complete");

			return res;
		}
		public static ConceptualMeshResult BuildConceptualMesh(this Topology topo, out ConceptualMesh cmesh, ProgressReporter reporter = null) {
			var res = new ConceptualMeshResult();
			BuildConceptualMeshInternal(topo, res, out cmesh, reporter);
			return res;
		}
		private static void BuildConceptualMeshInternal(this Topology topo, ConceptualMeshResult res, out ConceptualMesh cmesh,
			ProgressReporter reporter = null) {
			reporter = reporter ?? ProgressReporter.None();

			// First - build topology, perform local discretization

			reporter.ReportProgress(0);

			// Nodes, faces and cells are added in topology order from index 0. Cell and face
			// indices below are therefore used as region and arc indices.
			cmesh = new ConceptualMesh();
			// Each node in the topology gets 1-1 nodes in the conceptual mesh
			for (int ni = 0; ni < topo.Nodes.Count; ni++) {
				Node n = topo.Nodes[ni];
				cmesh.AddNode(n.Point);
			}
			reporter.ReportProgress(5);
			// Each arc in the sketch gets a face with two halfedges in the conceptual mesh
			// connecting its two nodes and its two flanking regions.
			for (int ari = 0; ari < topo.Arcs.Count; ari++) {
				Arc a = topo.Arcs[ari];
				// A side without a region gets -99. Later code treats any negative cell index as
				// no cell.
				cmesh.AddFace(a.StartNode, a.EndNode,
					a.RegionA < 0 ? -99 : a.RegionA,
					a.RegionB < 0 ? -99 : a.RegionB);
				cmesh.FaceRawLine[ari] = topo.GetArcPolyline(ari);
				// Later we will discretize each arc appropriately based on their region types
			}

			reporter.ReportProgress(10);

			// Each region in the sketch gets a cell in the conceptual mesh
			// Single SlidingMeshes will be built on these cells.
			for (int ri = 0; ri < topo.CompletedRegions.Count; ri++) {
				var md = GetRegionData(topo, ri);
				Region reg = topo.CompletedRegions[ri];
				int cidx = cmesh.AddCell();
				RegionRing outer = reg.OuterRing;
				for (int ai = 0; ai < outer.Arcs.Count; ai++) {
					ArcWithDirection arc = outer.Arcs[ai];
					cmesh.CellAddFace(cidx, arc.ArcID,
						(byte)(arc.IsForward ? 0 : 1));

				}
				var loop = cmesh.CellFaces[cidx];
				// All of the clockwise-orderings of the Arcs in this region are collected into a 'loop' for this mesh cell.
				cmesh.CellRegionMetadata[cidx] = md;
				// A non-constant region size function throws instead of adding an error to res.
				if (md.SizeFunction != SizeFunction.Constant) {
					throw new System.Exception("TIN size function not yet supported here");
				}
			}
			reporter.ReportProgress(15);

			// Discretize arcs in the FaceNodeString argument (indexed by arc index)
			// This includes exact local breaklines and support lines for quad patches, but does not include TIN patches and it declines global operations.
			// All these have the proper constraint state FIXED or NOTATTEMPTED after this loop completes.
			for (int ai = 0; ai < topo.Arcs.Count; ai++) {
				// Clearing first marks every arc as not yet discretized. Later passes fill only
				// arcs that are still null.
				cmesh.FaceNodeString[ai] = null;

				GetArcData(topo, ai, out var sf, out float constSz, out int count, out float bias,
					out bool constrainStretching, out bool distanceStraightLine, out float areaWeight, out float discretizeMagnetism
					, out bool followExactly);

				// sf, cs, rand seed, weights are arguments here
				// because global SF is still not constructed properly yet
				DiscretizeLine disc;

				// CountWithBias needs a count of at least 1 and a positive bias, and count 8
				// builds a DiscretizeLine with 9. Other functions need a positive constant size.
				// An invalid arc is reported and skipped without a discretization.
				if (sf == LinearSizeFunction.CountWithBias) {
					if (count < 1) {
						res.AddError("Arc count must be at least 1.", TopologyPrincipleElementType.Arc, ai);
						continue;
					}
					if (bias <= 0) {
						res.AddError("Arc has invalid Bias property for mesh discretization.", TopologyPrincipleElementType.Arc, ai);
						continue;
					}
					disc = new DiscretizeLine(count + 1, bias);
				}
				else {
					if (constSz <= 0) {
						res.AddError("Arc has invalid Constant Size property.", TopologyPrincipleElementType.Arc, ai);
						continue;
					}
					disc = new DiscretizeLine(constSz);
				}
				disc.constrainStretching = constrainStretching;
				disc.straightDistances = distanceStraightLine;
				disc.areaWeight = areaWeight;
				disc.discretizeMagnetism = discretizeMagnetism;
				disc.followExactly = followExactly;

				cmesh.FaceDiscretization[ai] = disc;

				GetArcAngles(topo, ai, out float angleLeft, out float angleRight);

				// Angles are stored in radians, so 90 degrees becomes about 1.5708.
				double arcAngleLeftRad = angleLeft * System.Math.PI / 180d;
				double arcAngleRightRad = angleRight * System.Math.PI / 180d;
				cmesh.FaceHalfArcAngle[ai] = new Duple<float>((float)arcAngleLeftRad, (float)arcAngleRightRad);
			}

			if (reporter.CancelRequested) {
				res.Success = false;
				return;
			}

			reporter.ReportProgress(20);
			reporter?.ReportMessage("Local arc discretization");

			// Organize and apply quad region discretization given the quad patch priority and arc matching constraints

			Dictionary<int, double> quadPriority = DetermineQuadPriority(cmesh);
			for (int fIdx = 0; fIdx < topo.Arcs.Count; fIdx++) {
				bool matchRegLine = false;

				PatchType patcht_a = PatchType.Empty, patcht_b = PatchType.Empty;
				int aIdx = cmesh.FaceCells[fIdx].A;
				if (aIdx >= 0) {
					patcht_a = cmesh.CellRegionMetadata[aIdx].PatchType;
				}
				int bIdx = cmesh.FaceCells[fIdx].B;
				if (bIdx >= 0) {
					patcht_b = cmesh.CellRegionMetadata[bIdx].PatchType;
				}

				// Arcs without a stretching constraint, and arcs between two quad cells of equal
				// priority, are fixed now from their own settings. The rest wait for the quad pass
				// or for the global size function.
				if (cmesh.FaceDiscretization[fIdx] == null) {
					continue;
				}
				if (!cmesh.FaceDiscretization[fIdx].constrainStretching) {
					matchRegLine = true;
				}
				else if (patcht_a is PatchType.Quad && patcht_b is PatchType.Quad) {
					matchRegLine = quadPriority[aIdx] == quadPriority[bIdx];
				}

				if (matchRegLine) {
					// this should be the so-called "smooth" method
					cmesh.SetArcNodesFromSmooth(fIdx, cmesh.FaceDiscretization[fIdx], false);
					cmesh.FaceNodeState[fIdx] = FaceDiscretizationState.FIXED;
				}
			}
			if (reporter.CancelRequested) {
				res.Success = false;
				return;
			}
			reporter.ReportProgress(30);
			reporter?.ReportMessage("Quad region discretization");

			// Quad cells are applied in descending priority, so a cell runs before any cell of
			// lower priority.
			var sortedPriority = quadPriority.Select(
				kvp => kvp
			).OrderBy(kvp => -kvp.Value);
			DiscretizeRegion discRegion = new DiscretizeRegion(cmesh);


			foreach (var pcs in sortedPriority) {
				int cellVal = pcs.Key;
				var md = GetRegionData(topo, cellVal);
				// Metadata is reread here, and empty regions are skipped even though they have a
				// priority entry.
				if (md.IsEmpty || md.PatchType != PatchType.Quad)
					continue;

				try {
					discRegion.Apply(cellVal);
				}
				catch (Exception ex) {
					if (ex is DynamicMeshException or System.ArgumentException) {
						res.AddError(ex.Message, TopologyPrincipleElementType.Region, cellVal);
						// After a failed quad region, its still-empty arcs get their local
						// discretization here, so they never reach the global size function pass.
						foreach (HalfEdge he in cmesh.CellFaces[cellVal]) {
							if (cmesh.FaceNodeString[he.fIdx] == null && cmesh.FaceDiscretization[he.fIdx] != null) {
								cmesh.SetArcNodesFromSmooth(he.fIdx, cmesh.FaceDiscretization[he.fIdx], false);
							}
						}
						continue;
					}
					throw;
				}
			}


			if (reporter.CancelRequested) {
				res.Success = false;
				return;
			}
			reporter.ReportProgress(70);
			reporter?.ReportMessage("Computing global size function");



			// Locally discretize arcs where it's not done yet.
			// Construct the global size function. Needs to be done
			// before we can locally discretize all arcs.
			cmesh.UpdateIslandBreaklineFaceCells();

			// Any failure building the global size function ends the pass with an error, and the
			// remaining arcs stay undiscretized.
			TinSizeFunction? globalSizeFunction = null;
			try {
				globalSizeFunction = cmesh.GetGlobalSizeFunction();
			}
			catch (MeshGenerationException ex) {
				res.AddError(ex.Message, ex.elementType, ex.elementIndex);
				return;
			}
			catch (Exception) {
				res.AddError("Internal error constructing global size function.", TopologyPrincipleElementType.Global, -1);
				return;
			}
			DiscretizeLine globalDisc = new DiscretizeLine(globalSizeFunction, false);
			for (int fIdx = 0; fIdx < topo.Arcs.Count; fIdx++) {
				if (cmesh.FaceNodeString[fIdx] == null && cmesh.FaceDiscretization[fIdx] != null) {
					if (globalDisc != null) {
						int aIdx = cmesh.FaceCells[fIdx].A;
						int bIdx = cmesh.FaceCells[fIdx].B;
						PatchType patcht_a = PatchType.Empty, patcht_b = PatchType.Empty;
						if (aIdx >= 0) {
							patcht_a = GetRegionData(topo, aIdx).PatchType;
						}
						if (bIdx >= 0) {
							patcht_b = GetRegionData(topo, bIdx).PatchType;
						}
						// The arc keeps its own discretization settings, with the size function
						// replaced by the global one.
						var fd = cmesh.FaceDiscretization[fIdx].Clone();
						fd.sizeFunction = globalSizeFunction;
						cmesh.FaceDiscretization[fIdx] = fd;
					}

					cmesh.SetArcNodesFromSmooth(fIdx, cmesh.FaceDiscretization[fIdx], false);
				}
			}

			reporter.ReportProgress(100);
			reporter?.ReportMessage("Discretization complete");
		}

		/// <summary>
		/// Construct quad/cartesian <see cref="SlidingMesh"/> from conceptual mesh. Does not include UnstructuredTriangle ("TIN") patch elements.
		/// </summary>
		/// <param name="topo">The topology object.</param>
		/// <param name="cmesh">The conceptual mesh.</param>
		/// <param name="computedMeshes">Output meshes, one per built region.</param>
		/// <param name="computeOnlyTheseRegions">Optional region indices to build; all regions when null.</param>
		/// <returns>The result of the meshing operation.</returns>
		public static ConceptualMeshResult BuildMesh(this Topology topo, ConceptualMesh cmesh,
			out SlidingMesh[] computedMeshes, int[]? computeOnlyTheseRegions = null) {
			var res = new ConceptualMeshResult();
			BuildMeshInternal(topo, cmesh, res, out computedMeshes, computeOnlyTheseRegions);
			return res;
		}
		private static ConceptualMeshResult BuildMeshInternal(this Topology topo, ConceptualMesh cmesh, ConceptualMeshResult res,
			out SlidingMesh[] computedMeshes, int[]? computeOnlyTheseRegions = null) {
			// With a subset, computedMeshes is indexed by position in computeOnlyTheseRegions, not
			// by region index: subset {4, 7} puts region 7 in slot 1.
			if (computeOnlyTheseRegions == null)
				computedMeshes = new SlidingMesh[topo.CompletedRegions.Count];
			else
				computedMeshes = new SlidingMesh[computeOnlyTheseRegions.Length];
			// With the metadata added, build each region into a mesh
			for (int regionIdx = 0; regionIdx < computedMeshes.Length; regionIdx++) {
				int ri = computeOnlyTheseRegions == null ? regionIdx : computeOnlyTheseRegions[regionIdx];
				// Build this mesh piece
				Region reg = topo.CompletedRegions[ri];
				RegionRing outer = reg.OuterRing;

				var md = GetRegionData(topo, ri);
				// An empty region leaves a null slot and adds no error.
				if (md.IsEmpty) {
					continue;
				}

				IRegionGenerator generator = GetRegionGenerator(topo, cmesh, ri, res);
				bool generatorSound = false;
				bool meshSound;
				List<DynamicMeshError>? errors;
				try {
					var built = generator.Generate();
					generatorSound = built.CheckMesh(out errors);
					if (!generatorSound) {
						_logger.LogWarning("Mesh generated for region {RegionIdx} has errors.", ri);
						res.AddError("Mesh had errors.", TopologyPrincipleElementType.Region, ri);
					}
					computedMeshes[regionIdx] = built;
				}
				catch (Exception ex) {
					_logger.LogWarning(ex, "Mesh generation error for region {RegionIdx}.", ri);
					res.AddError("Unable to create mesh generator.", TopologyPrincipleElementType.Region, ri);
					if (ContinueOnBadMeshgen) {
						continue;
					}
					return null;
				}
				try {
					// A postprocessing failure discards the built mesh.
					PostprocessRegion(computedMeshes[regionIdx], md);
				}
				catch (Exception ex) {
					_logger.LogWarning(ex, "Mesh post-processing error for region {RegionIdx}.", ri);
					res.AddError("Unable to post-process mesh.", TopologyPrincipleElementType.Region, ri);
					computedMeshes[regionIdx] = null;
					if (ContinueOnBadMeshgen) {
						continue;
					}
					return null;
				}
				meshSound = computedMeshes[regionIdx].CheckMesh(out errors);
				// The non-short-circuit & reports postprocessing corruption only when the
				// generated mesh was sound, so a region already flagged is not reported twice.
				if (!meshSound & generatorSound) {
					_logger.LogWarning("Region postprocessing corrupted mesh for region {RegionIdx}.", ri);
					res.AddError("Mesh had errors during postprocessing.", TopologyPrincipleElementType.Region, ri);

				}
			}
			return res;
		}
		private static ConceptualMeshResult BuildMeshInternal_Parallel(this Topology topo, ConceptualMesh cmesh, ConceptualMeshResult res,
			SlidingMesh[] computedMeshes, ProgressReporter reporter = null) {
			reporter = reporter ?? ProgressReporter.None();

			// compile list of todo
			int ntodo = 0;
			// Only null slots are built. Slots recovered from the cache are left as they are.
			for (int regionIdx = 0; regionIdx < computedMeshes.Length; regionIdx++) {
				if (computedMeshes[regionIdx] == null)
					ntodo++;
			}
			float progressPerRegion = 1f / ntodo;

			int[] todo = new int[ntodo];
			ntodo = 0;
			for (int regionIdx = 0; regionIdx < computedMeshes.Length; regionIdx++) {
				if (computedMeshes[regionIdx] == null) {
					todo[ntodo] = regionIdx;
					ntodo++;
				}
			}
			if (ntodo == 0)
				return res;

			if (reporter.CancelRequested) {
				res.Success = false;
				return res;
			}
			// Each region weighs 1/ntodo of the total: with 4 regions, one at 100 and three at 0
			// report 25.
			double regionPercentOfWhole = 1d / ntodo;
			int[] individualRegionProgress = new int[ntodo];
			// With the metadata added, build each region into a mesh
			Parallel.For(0, todo.Length,
			(ii) => {
				int regionIdx = todo[ii];
				ProgressReporter regionReporter = new ProgressReporter();
				// The handler runs on the reporting region's thread. A cancel on the outer
				// reporter reaches the region's reporter at that region's next progress report.
				regionReporter.ProgressReported += ((sender, prog) => {
					if (reporter.CancelRequested) {
						regionReporter.RequestCancel();
						return;
					}
					// Unchanged progress is not reported again.
					if (individualRegionProgress[ii] == prog)
						return;
					individualRegionProgress[ii] = prog;
					double progress = 0;
					for (int i = 0; i < individualRegionProgress.Length; i++) {
						progress += individualRegionProgress[i] * regionPercentOfWhole;
					}
					reporter.ReportProgress((int)progress);
				});

				Region reg = topo.CompletedRegions[regionIdx];
				RegionRing outer = reg.OuterRing;
				MeshRegionMetadata md = GetRegionData(topo, regionIdx);

				if (md.IsEmpty) {
					return;
				}
				try {
					// 15% here
					IRegionGenerator generator = GetRegionGenerator(topo, cmesh, regionIdx, res);
					// Generation maps to 0 to 15 of the region's progress, the mesh check reports
					// 16, and postprocessing maps to 16 to 100.
					var built = generator.Generate(null, regionReporter
						.WithProgressModifier(0, 0.15f));
					// A cancel after generation returns before the mesh is stored, so the slot
					// stays null.
					if (reporter.CancelRequested) {
						res.Success = false;
						return;
					}
					bool generatorSound = built.CheckMesh(out var errors);
					regionReporter.ReportProgress(16);
					if (reporter.CancelRequested) {
						res.Success = false;
						return;
					}
					computedMeshes[regionIdx] = built;
				}
				catch (Exception ex) {
					_logger.LogWarning(ex, "Mesh generation error for region {RegionIdx}.", regionIdx);
					res.AddError("Unable to generate mesh for region.", TopologyPrincipleElementType.Region, regionIdx);
					return;
				}
				try {
					// last 84% here
					PostprocessRegion(computedMeshes[regionIdx], md,
						regionReporter.WithProgressModifier(16, 0.84f));
				}
				catch (Exception ex) {
					_logger.LogWarning(ex, "Mesh post-processing error for region {RegionIdx}.", regionIdx);
					res.AddError("Unable to post-process mesh.", TopologyPrincipleElementType.Region, regionIdx);
					computedMeshes[regionIdx] = null;
				}
			});

			return res;

		}

		/// <summary>
		/// Scores each arc, then gives each quad cell a priority. An arc scores -1 (skip) when it
		/// has the same cell on both sides or no usable quad side. It scores 0 with one usable quad
		/// side and double.MaxValue with quad cells on both sides. Starting from the 0 arcs, each
		/// quad cell lowers the arcs on the opposite side. They drop to 1 when its parallel sides
		/// have more approximate points than its cross sides, otherwise to 0. The result holds only
		/// quad cells.
		/// </summary>
		public static Dictionary<int, double> DetermineQuadPriority(ConceptualMesh cmesh) {
			PriorityQueue<int, double> openSet = new PriorityQueue<int, double>();
			List<double> arcScores = new List<double>(cmesh.FaceCount);

			PatchType cell_patch_type(int cellIndex) {
				if (cellIndex < 0)
					return PatchType.Empty;
				return cmesh.CellRegionMetadata[cellIndex].PatchType;
			}
			// True when the cell on this side does not hold this half-edge in its face loop. Such
			// an arc is treated as not bounding that quad.
			bool face_subtended_by_cell(int faceIndex, byte orient) {
				int cellIndex = cmesh.FaceCells[faceIndex][orient];
				if (cellIndex < 0)
					return false;
				return !cmesh.CellFaces[cellIndex].Contains(new HalfEdge(faceIndex, orient));
			}

			// -1 is skip
			// 0 is available
			// determine score for each arc
			for (int i = 0; i < cmesh.FaceCount; i++) {
				double res;
				if (cmesh.FaceCells[i].A == cmesh.FaceCells[i].B) res = -1;
				else {
					PatchType patcht_a = cell_patch_type( cmesh.FaceCells[i].A);
					PatchType patcht_b = cell_patch_type( cmesh.FaceCells[i].B);

					if (patcht_a is PatchType.Quad && !face_subtended_by_cell(i, 0)) {
						if (patcht_b is PatchType.Quad && !face_subtended_by_cell(i, 1)) {
							res = double.MaxValue;
						}
						else {
							res = 0;
						}
					}
					else if (patcht_b is PatchType.Quad && !face_subtended_by_cell(i, 1)) {
						res = 0;
					}
					else {
						res = -1;
					}

					if (res == 0) {
						openSet.Enqueue(i, res);
					}
				}
				arcScores.Add(res);
			}

			// minus infinity score automatically added to all skip arcs
			// positive infinity score on all arcs that "must make decisions" and cannot be deduced from other scores

			while (openSet.Count > 0) {
				if (!openSet.TryDequeue(out int fIdx, out double priority)) {
					break;
				}
				// A stale queue entry: the arc's score was lowered after it was queued.
				if (arcScores[fIdx] < priority)// if changed before reached
					continue;

				for (int s = 0; s < 2; s++) {
					int cIdx = cmesh.FaceCells[fIdx][s];
					// too simple for an interpolated meshing global data arrangement but it covers a lot of practical cases.
					if (cell_patch_type( cIdx) is PatchType.Quad && !face_subtended_by_cell( fIdx, (byte)s)) {
						var pSides = PatchSide.FromConceptualMesh(cmesh, cIdx);
						bool foundSelf = false;
						int selfSide;
						// The break keeps selfSide on the side that holds the arc, so the
						// increment does not move past it.
						for (selfSide = 0; selfSide < 4 & !foundSelf; selfSide++) {
							foreach (HalfEdge he_i in pSides[selfSide].SidePieces) {
								if (he_i.fIdx == fIdx) {
									foundSelf = true;
									break;
								}
							}
							if (foundSelf)
								break;
						}
						// Example: sides 0 and 2 near 10 points and sides 1 and 3 near 4 give
						// parallel 10 against cross 4, so the opposite side's arcs drop to 1.
						double score_parallel = 0.5 * (pSides[selfSide].ApproxLocalCount() + pSides[(selfSide + 2) % 4].ApproxLocalCount());
						double score_cross = 0.5 * (pSides[(selfSide + 1) % 4].ApproxLocalCount() + pSides[(selfSide + 3) % 4].ApproxLocalCount());

						double newScore = (score_parallel > score_cross) ? 1 : 0;
						foreach (HalfEdge he in pSides[(selfSide + 2) % 4].SidePieces) {
							// Scores only ever decrease, so the propagation loop ends.
							if (arcScores[he.fIdx] > newScore) {
								arcScores[he.fIdx] = newScore;
								openSet.Enqueue(he.fIdx, arcScores[he.fIdx]);
							}
						}
					}
				}
			}

			Dictionary<int, double> priorityQueue = new Dictionary<int, double>();
			foreach (int fIdx in cmesh.CellIterator()) {
				if (cmesh.CellRegionMetadata[fIdx].PatchType is not PatchType.Quad)
					continue;
				var pSides = PatchSide.FromConceptualMesh(cmesh, fIdx);
				double[] cellScores = new double[4];
				for (int i = 0; i < 4; i++) {
					cellScores[i] = pSides[i].SidePieces.Min(he => arcScores[he.fIdx]);
				}
				// A cell's priority is the better of its two directions, and each direction is
				// limited by its weaker side. Side minima {MaxValue, 0, 1, MaxValue} give
				// horizontal min(MaxValue, 1) = 1 and vertical min(MaxValue, 0) = 0, so the
				// priority is 1.
				double maxHorz = Math.Min(cellScores[0], cellScores[2]);
				double maxVert = Math.Min(cellScores[3], cellScores[1]);
				double final = Math.Max(maxHorz, maxVert);
				priorityQueue.Add(fIdx, final);
			}

			return priorityQueue;
		}


		#region RegionGenerator

		/// <summary>
		/// Builds the whole conceptual mesh on every call to get one region's size function.
		/// Returns null when that build fails or the region has no generator.
		/// </summary>
		public static ISizeFunction? GetRegionSizeFunction(this Topology topo, int regionId, bool secondary) {
			var res = BuildConceptualMesh(topo, out var cmesh);
			if (res.Success) {
				var RG = GetRegionGenerator(topo, cmesh, regionId, res);
				return RG?.GetRegionSizeFunction(secondary);
			}
			else
				return null;
		}
		public static IRegionGenerator? GetRegionGenerator(this Topology topo, ConceptualMesh cmesh, int regionId, ConceptualMeshResult res) {
			MeshRegionMetadata md = GetRegionData(topo, regionId);
			if (md.IsEmpty)
				return null;
			PatchType patch_type = md.PatchType;
			if (patch_type is PatchType.Quad) {
				// A quad needs at least four half-edges in its face loop.
				if (cmesh.CellFaces[regionId].Count < 4) {
					res.AddError("Quad patches requires at least 4 Arcs", TopologyPrincipleElementType.Region, regionId);
					return null;
				}
				return new HybridQuadPatch(cmesh, regionId) {
					sizeTolerance=md.SizeTolerance,
				};
			}
			if (patch_type is PatchType.TrianglePaver) {
				if (md.SizeFunction == SizeFunction.Constant) {
					// A constant size of 0 or less is accepted only with a stretch rate of exactly
					// 0. The error is reported against the control point index.
					if (md.ConstantSize <= 0 && md.StretchRate != 0) {
						res.AddError("Constant Size Function has invalid data (<= 0).", TopologyPrincipleElementType.ControlPoint, topo.CompletedRegions[regionId].ControlPointIndex);
						return null;
					}
					var tp = new TrianglePaver(cmesh, regionId) {
						targetSizeFunction = new ConstantSizeFunction(md.ConstantSize),
						stretchRate = md.StretchRate
					};
					// Assigned after the initializer has set targetSizeFunction and stretchRate.
					tp.sizeFunction = tp.GetRegionSizeFunction();
					return tp;
				}
				else {
					throw new System.NotSupportedException();
				}
			}
			if (patch_type is PatchType.Cartesian) {
				// U spacing comes from ConstantSize and V spacing from SecondaryConstantSize.
				var c= new CartesianPatch(cmesh, regionId) {
					sizeFunctionU = new ConstantSizeFunction(md.ConstantSize),
					sizeFunctionV = new ConstantSizeFunction(md.SecondaryConstantSize),
					rotateDegCCW = md.RotationDegrees,
					stretchRateFromBoundary = md.StretchRate,
				};
				return c;
			}

			// Any other patch type throws.
			throw new System.NotSupportedException();
		}

		#endregion

		/// <summary>
		/// Perform postprocessing on a mesh for a region. This is meant by the Sliding Mesh to be local postprocessing operations.
		/// </summary>
		/// <param name="mesh">The input mesh, modified in place.</param>
		/// <param name="md">The mesh metadata.</param>
		/// <param name="reporter">Optional progress reporter.</param>
		private static void PostprocessRegion(SlidingMesh mesh, MeshRegionMetadata md, ProgressReporter reporter = null) {
			reporter = reporter ?? ProgressReporter.None();

			// Each recipe step gets an equal slice of progress: with 4 steps, step 2 starts at 50
			// and spans 25.
			int steps = md.RegionRecipe?.Steps.Count ?? 0;
			float fracPerStep = 1.0f / steps;
			if (md.RegionRecipe != null)
				for (int si = 0; si < steps; si++) {

					TopologyStep step = md.RegionRecipe.Steps[si];
					// apply should throw if guaranteed failure
					step.Apply(mesh, md, reporter.WithProgressModifier((int)(si * fracPerStep * 100), fracPerStep));
					// A cancel stops between steps and also skips setting multipoint faces.
					if (reporter.CancelRequested)
						return;
				}
			// Runs after all recipe steps, and also when there is no recipe. Only the magnitude of
			// the precision is used, so -0.2 and 0.2 act alike.
			mesh.SetMultipointFaces(Math.Abs(md.MultipointPrecision));
		}

		private static void PostprocessGlobal(ref SlidingMesh mesh, ConceptualMesh cmesh, ConceptualMeshResult res) {
			// this is a global pass for matching exact quad operations at the global level.
			// This is for correctness not precision, so it should always run if exists.
			try {
				var rmp = new RepairMultipointConflicts(mesh, cmesh);
				// When the repair reports changes, the mesh is copied into a new SlidingMesh and
				// the caller's reference is replaced.
				if (rmp.Process()) {
					SlidingMesh fkClone = new SlidingMesh();
					fkClone.MergeMesh(mesh);
					mesh = fkClone;
				}
			}
			catch (Exception ex) {
				_logger.LogWarning(ex, "Mesh post-processing error for global exact arcs.");
				res.AddError("Unable to post-process global exact arcs.", TopologyPrincipleElementType.Global, -1);
			}
			string prep_src = "";
			try {
				// user could copy-paste something not applicable
				if (TopologyRecipe.TryParse(prep_src, out TopologyRecipe recipe, true)) {
					foreach (TopologyStep step in recipe.Steps) {
						step.Apply(mesh);
					}
				}
				else {
					res.AddError("Unable to parse global recipe.", TopologyPrincipleElementType.Global, -1);
				}
			}
			catch (Exception ex) {
				_logger.LogWarning(ex, "Mesh post-processing error for global mesh.");
				res.AddError("Unable to post-process global mesh.", TopologyPrincipleElementType.Global, -1);
			}
		}
	}
}
