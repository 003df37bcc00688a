/*
 * Extends a dynamic mesh so that nodes and edges can be tied to constraint polylines, and so that
 * a tied node slides along its polyline instead of moving freely. Per-node, per-face and per-cell
 * lists run parallel to the base mesh arrays and share their indices. The AddNode, AddFace and
 * AddCell overrides keep those lists the same length as the mesh. The main flows are snapping
 * nodes to constraints, sliding nodes inside neighbour-derived bounds, building curved face
 * geometry, merging meshes, clipping against conceptual-mesh boundaries by tracing polyline
 * crossings, filling boundary gaps and exporting to a Mesh. Merging maps constraints, then nodes,
 * then faces, then cells. JSON output goes through SimpleRepr, while the converter's Read always
 * throws, so loading happens through the UpdateFromJson overrides.
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;
using System.Text.Json;
using System.Linq;

using Utility.Extensions;
using Utility.Miscellaneous;
using Utility.Progress;

using Geospatial.Vectors.Topology;
using Geospatial.Transformers;
using Geospatial.DataStructures;
using System;
using System.Collections;
using System.Diagnostics;
using System.IO;

namespace Geospatial.Vectors.MeshTopology
{
    [JsonConverter(typeof(SlidingMeshJsonConverter))]
    public partial class SlidingMesh : DynamicMesh
    {
        /// <summary>
        /// Lowest valid node constraint state; it matches the lower bound that CheckMesh applies to
        /// nodes.
        /// </summary>
        private const ConstraintState MinNodeConstraint = ConstraintState.FIXED;
        /// <summary>
        /// Lowest valid face constraint state; it matches the lower bound that CheckMesh applies to
        /// faces.
        /// </summary>
        private const ConstraintState MinFaceConstraint = ConstraintState.FREE;

        /// <summary>
        /// One entry per node index. A non-negative value is an index into constraints, and the
        /// special states FIXED and FREE are stored as they are. SnapToConstraints and
        /// SnapToConceptualMesh reset only the non-negative entries.
        /// </summary>
        public List<ConstraintState> NodeConstraints;
        /// <summary>
        /// Cached position of each node along its constraint polyline, or NullPointOnPolyline when
        /// the node is not on one. SlideNode writes it directly. UpdatePointOnPolyline recomputes
        /// it from the node point after other moves.
        /// </summary>
        public List<PointOnPolyline> NodePointOnConstraint;
        /// <summary>
        /// One entry per face. A non-negative value names the constraint the face lies along. A
        /// face is normally only constrained when both of its end nodes are on that constraint or
        /// FIXED, which is the rule CheckMesh enforces.
        /// </summary>
        public List<ConstraintState> FaceConstraints;
        /// <summary>
        /// Desired length per face. A value of -1 means unset. Merging copies a set value over an
        /// unset one and averages two set values.
        /// </summary>
        public List<float> FaceTargetLength;
        /// <summary>
        /// Cached multipoint geometry per face. Null means the face is drawn as the straight
        /// segment between its nodes, and every reader falls back to FaceSimpleGeometry in that
        /// case.
        /// </summary>
        public List<Polyline> FaceSmoothLine;

        /// <summary>
        /// Side lists used only by 1D reach cells. CheckMesh1DCells requires null here for 2D cells
        /// and four non-empty lists for reach cells.
        /// </summary>
        public List<Cell1DSide> CellSides;
        public List<CellType> CellTypes;

        /// <summary>
        /// Constraint polylines addressed by the integers stored in NodeConstraints and
        /// FaceConstraints. Each entry also carries the conceptual arc index and a mode.
        /// </summary>
        public VirtualConstraints constraints;

        /// <summary>
        /// Optional spatial transform. Unconstrained faces get curved geometry only when it is set
        /// and reports IsReversible.
        /// </summary>
        public ISpatialTransformer transform;
        /// <summary>
        /// Clearance passed to CellNudgedCircumcenter when a cell has no curved faces.
        /// </summary>
        public static double DefaultCircumcenterClearance = 0.25;

        #region Properties

        /// <summary>
        /// Kind of each cell, stored in CellTypes and serialized as its integer value.
        /// CheckMesh1DCells reports CELL_STORAGE as a bad cell type.
        /// </summary>
        public enum CellType
        {
            CELL_2D = 0,
            CELL_1D_REACH = 1,
            CELL_1D_JUNCTION = 2,
            CELL_STORAGE = 3,
        }

        /// <summary>
        /// Selects the clipping path in ClipToBoundary: CutCells goes to the flush path, and both
        /// other values go to the ragged path with the same settings.
        /// </summary>
        public enum ClipMode
        {
            CutCells, // Cut cells at their face boundaries
            RaggedCells, // Allow clip to cut cells not on cut boundary
            RaggedWithScale  // Cut cells based on scale and clearance (for stretchRateFromBoundary mode)
        }

        /// <summary>
        /// Kind of a Crossing. Crossings built by plain face intersection keep the default CROSS.
        /// GetArcCrossings marks crossings made while running along an edge or through a node as
        /// COLLINEAR.
        /// </summary>
        public enum CrossingType : byte
        {
            CROSS = 0,
            COLLINEAR = 1,
        }

        /// <summary>
        /// Four index lists attached to a reach cell. Inside this class they are only checked for
        /// presence and emptiness.
        /// </summary>
        public class Cell1DSide
        {
            public List<int> SideUpstream;
            public List<int> SideDownstream;
            public List<int> SideLeft;
            public List<int> SideRight;
        }

        /// <summary>
        /// One place where a traced polyline meets a mesh face. The fields hold the face and side,
        /// the position on the traced polyline, and the position along the face measured from its
        /// first node A. For flush cuts, newNode holds the node created by splitting the face
        /// there.
        /// </summary>
        public class Crossing
        {
            public HalfEdge halfEdge;
            public PointOnPolyline pop;
            /// <summary>
            /// Fraction along the face from FaceNodes A toward B. It is converted from half-edge
            /// direction by taking one minus the value when orient is 1.
            /// </summary>
            public double faceFraction;
            public int newNode;
            public CrossingType crossingType;
        }

        /// <summary>
        /// Write-only converter: writing goes through SimpleRepr, and reading is not supported.
        /// </summary>
        public class SlidingMeshJsonConverter : JsonConverter<SlidingMesh>
        {
            public override SlidingMesh Read(
                ref Utf8JsonReader reader,
                Type typeToConvert,
                JsonSerializerOptions options
            )
            {
                // Reading always fails, so a SlidingMesh cannot be deserialized through
                // JsonSerializer. Loading uses the UpdateFromJson overrides instead.
                throw new JsonException();
            }

            public override void Write(
                Utf8JsonWriter writer,
                SlidingMesh obj,
                JsonSerializerOptions options
            )
            {
                // The mesh is turned into plain dictionaries first and serialized with the
                // caller's options, so converters registered there also apply to the nested
                // values. The result is then copied in as a raw value.
                object representation = obj.SimpleRepr();
                string serialized = JsonSerializer.Serialize(representation, options);
                writer.WriteRawValue(serialized);
            }
        }

        /// <summary>
        /// Every node created through this override starts FREE with no position on a constraint,
        /// which keeps the parallel lists aligned. Callers that need a constrained or FIXED node
        /// overwrite the entries after the call.
        /// </summary>
        public override int AddNode(Point point)
        {
            int nIdx = base.AddNode(point);
            NodeConstraints.Add(ConstraintState.FREE);
            NodePointOnConstraint.Add(PointOnPolyline.NullPointOnPolyline);
            return nIdx;
        }

        /// <summary>
        /// New faces start unconstrained, with no target length (-1) and no cached geometry
        /// (straight).
        /// </summary>
        public override int AddFace(int nodeA, int nodeB, int cellA = -99, int cellB = -99)
        {
            int fIdx = base.AddFace(nodeA, nodeB, cellA, cellB);
            FaceConstraints.Add(ConstraintState.FREE);
            FaceTargetLength.Add(-1.0f);
            FaceSmoothLine.Add(null);
            return fIdx;
        }

        /// <summary>
        /// New cells default to 2D with no side lists, which satisfies CheckMesh1DCells.
        /// </summary>
        public override int AddCell()
        {
            int cIdx = base.AddCell();
            CellTypes.Add(CellType.CELL_2D);
            CellSides.Add(null);
            return cIdx;
        }

        public override void DeleteCell(int cIdx)
        {
            // The slot is reset to the same defaults a new cell gets before the base deletion
            // runs.
            CellTypes[cIdx] = CellType.CELL_2D;
            CellSides[cIdx] = null;
            base.DeleteCell(cIdx);
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Upcast form DynamicMesh to SlidingMesh
        /// </summary>
        /// <param name="dMesh"></param>
        public SlidingMesh(DynamicMesh dMesh) : base(dMesh)
        {
            // Wrapping an existing DynamicMesh gives every existing node and face default state.
            // No node is on a constraint and the constraint set starts empty, so SnapToConstraints
            // or similar must run to tie anything down.
            NodeConstraints = Enumerable.Repeat(ConstraintState.FREE, NodeCount).ToList();
            NodePointOnConstraint = Enumerable.Repeat(PointOnPolyline.NullPointOnPolyline, NodeCount).ToList();
            FaceConstraints = Enumerable.Repeat(ConstraintState.FREE, FaceCount).ToList();
            FaceTargetLength = Enumerable.Repeat(-1.0f, FaceCount).ToList();
            FaceSmoothLine = Enumerable.Repeat<Polyline>(null, FaceCount).ToList();

            // An array of nulls of length CellCount, so every existing cell starts with no side
            // lists.
            CellSides = new List<Cell1DSide>(new Cell1DSide[CellCount]);
            CellTypes = Enumerable.Repeat(CellType.CELL_2D, CellCount).ToList();

            constraints = new VirtualConstraints();
        }

        public SlidingMesh()
        {
            NodeConstraints = new List<ConstraintState>();
            NodePointOnConstraint = new List<PointOnPolyline>();
            FaceConstraints = new List<ConstraintState>();
            FaceTargetLength = new List<float>();
            FaceSmoothLine = new List<Polyline>();

            CellSides = new List<Cell1DSide>();
            CellTypes = new List<CellType>();

            constraints = new VirtualConstraints();
        }

        /// <summary>
        /// Merge many meshes into one
        /// </summary>
        /// <param name="inputs"></param>
        /// <returns></returns>
        public static SlidingMesh Merge(IList<SlidingMesh> inputs, double nodeTolerance = 1.0E-03)
        {
            // Merges all inputs into a new mesh. If merging one input throws, that index is
            // blacklisted and the whole merge restarts from an empty mesh. For example, with three
            // inputs where input 1 fails, the first pass merges input 0 and hits the failure, and
            // the second pass merges 0 and 2. Null inputs are skipped. Each failure repeats all
            // earlier merges.
            HashSet<int> blacklist = null;
            SlidingMesh toReturn = new SlidingMesh();
            Dictionary<int, int> arcToConstraint = null;
            for(int i = 0; i < inputs.Count; i++)
            {
                // Blacklisted inputs are skipped on every later pass.
                if (blacklist?.Contains(i) == true)
                {
                    continue;
                }
                if (inputs[i] == null)
                {
                    continue;
                }
                try
                {
                    // arcToConstraint is carried across calls so each merge reuses the
                    // arc-to-constraint lookup of the growing mesh instead of rebuilding it.
                    toReturn.MergeMesh(inputs[i], ref arcToConstraint, nodeTolerance);
                }
                catch (Exception)
                {
                    blacklist ??= new HashSet<int>();
                    blacklist.Add(i);
                    toReturn = new SlidingMesh();
                    // The lookup points at constraint indices of the discarded mesh, so it must be
                    // dropped along with it.
                    arcToConstraint = null;
                    // Set to -1 so the loop increment brings the restart back to index 0.
                    i = -1;
                }
            }
            return toReturn;
        }
        #endregion

        #region Json Serialization
        public override Dictionary<string, object> SimpleRepr()
        {
            var repr = base.SimpleRepr();
            // Only the constraint set is added at mesh level. Per-node, per-face and per-cell
            // extras are added in the element-level overrides.
            repr["constraints"] = constraints.SimpleRepr();
            return repr;
        }

        public override void UpdateFromJson(Dictionary<string, JsonElement> simpleRepr)
        {
            // Constraints are restored before the base data. UpdateNodeFromJson looks up
            // constraints by each node's stored level, so the constraint set must be in place
            // before nodes are read.
            constraints.UpdateFromJson(simpleRepr["constraints"]);
            base.UpdateFromJson(simpleRepr);
        }

        public override void UpdateFaceFromJson(int fIdx, JsonElement rec)
        {
            base.UpdateFaceFromJson(fIdx, rec);
            // Both face properties are optional. When one is absent, the defaults set by AddFace
            // remain.
            if (rec.TryGetProperty("constraint", out var node))
            {
                FaceConstraints[fIdx] = (ConstraintState)(node.GetInt32());
            }
            if (rec.TryGetProperty("targetLength", out node))
            {
                FaceTargetLength[fIdx] = node.GetSingle();
            }
        }

        //For SimpleJsonDumpable, returns a dict
        public override Dictionary<string, object> FaceSimpleRepr(int fIdx)
        {
            var repr = base.FaceSimpleRepr(fIdx);
            repr["constraint"] = FaceConstraints[fIdx];
            repr["targetLength"] = FaceTargetLength[fIdx];

            // Faces without cached curved geometry still export a line, the straight two-point
            // one, so smoothStringXY is always filled.
            Polyline smooth = FaceSmoothLine[fIdx] ?? FaceSimpleGeometry(fIdx);

            repr["smoothStringXY"] = SerializePolyline(smooth);
            return repr;
        }

        public override void UpdateNodeFromJson(int nIdx, JsonElement rec)
        {
            base.UpdateNodeFromJson(nIdx, rec);
            // Unlike the face and cell properties, "constraint" is required, and GetProperty
            // throws when it is missing.
            NodeConstraints[nIdx] = (ConstraintState)(rec.GetProperty("constraint").GetInt32());
            // The position along the constraint is not stored in JSON. It is recomputed by
            // projecting the node point onto the constraint polyline, or set to null for FIXED and
            // FREE nodes.
            NodePointOnConstraint[nIdx] = NodeConstraints[nIdx] >= 0
                ? constraints[(int)NodeConstraints[nIdx]].polyline.NearestPointOnPolyline(NodePoints[nIdx])
                : PointOnPolyline.NullPointOnPolyline;
        }


        //For SimpleJsonDumpable, returns a dict
        public override Dictionary<string, object> NodeSimpleRepr(int nIdx)
        {
            var repr = base.NodeSimpleRepr(nIdx);
            // Only the constraint level is written. The position along the constraint is derived
            // again on load.
            repr["constraint"] = NodeConstraints[nIdx];
            return repr;
        }

        //For SimpleJsonDumpable, returns a dict
        public override Dictionary<string, object> CellSimpleRepr(int cIdx)
        {
            var repr = base.CellSimpleRepr(cIdx);
            // Written as the enum value. UpdateCellFromJson reads it back with GetInt32, so the
            // serializer must emit enums as numbers for the round trip to work.
            repr["cellType"] = CellTypes[cIdx];
            return repr;
        }

        public override void UpdateCellFromJson(int cIdx, JsonElement rec)
        {
            base.UpdateCellFromJson(cIdx, rec);
            if (rec.TryGetProperty("cellType", out var node))
            {
                // Optional. Missing values leave CELL_2D from AddCell.
                CellTypes[cIdx] = (CellType)node.GetInt32();
            }
        }
        #endregion

        #region MeshImpl
        /// <summary>
        /// Runs the base checks, then adds constraint rules, and returns true only when the shared
        /// error list is empty. A node's level must be at least FIXED and below constraints.Count.
        /// A face's level must be at least FREE and below constraints.Count.
        /// </summary>
        public bool CheckMesh(out List<DynamicMeshError> errors)
        {
            base.CheckMesh(out errors);
            for (int i = 0; i < NodeCount; i++)
            {
                if (NodeDeleted[i])
                {
                    continue;
                }
                ConstraintState cLevel = NodeConstraints[i];
                // The cast compares the level as a constraint index. A node pointing one past the
                // last constraint is reported.
                if ((cLevel < ConstraintState.FIXED) || (int)cLevel >= constraints.Count)
                {
                    errors.Add(new DynamicMeshError() { errorType = DynamicMeshErrorType.NODE_CONSTRAINT, element = i });
                }
            }
            for (int i = 0; i < FaceCount; i++)
            {
                if (FaceDeleted[i])
                {
                    continue;
                }
                ConstraintState cLevel = FaceConstraints[i];
                if (cLevel < ConstraintState.FREE || (int)cLevel >= constraints.Count)
                {
                    errors.Add(new DynamicMeshError() { errorType = DynamicMeshErrorType.FACE_CONSTRAINT, element = i });
                }
                // For a constrained face, each end node must be FIXED or on the same constraint.
                // Each failing end adds its own error, so one face can be reported twice.
                if (cLevel >= 0)
                {
                    //Look at its Nodes
                    foreach (var fnIdx in FaceNodes[i])
                    {
                        if (NodeConstraints[fnIdx] != ConstraintState.FIXED && cLevel != NodeConstraints[fnIdx])
                        {
                            errors.Add(new DynamicMeshError() { errorType = DynamicMeshErrorType.FACE_CONSTRAINT, element = i });
                        }
                    }
                }
            }
            // Cell rules are checked last and add to the same list.
            CheckMesh1DCells(errors);
            return errors.Count == 0;
        }

        /// <summary>
        /// Checks cell type against side data. 2D cells must have null sides, reach cells need all
        /// four side lists present and non-empty, junctions are accepted as they are, and any other
        /// type is reported as BAD_CELL_TYPE.
        /// </summary>
        protected void CheckMesh1DCells(List<DynamicMeshError> errors)
        {
            foreach (var cIdx in CellIterator())
            {
                if (CellTypes[cIdx] == CellType.CELL_2D)
                {
                    if (CellSides[cIdx] != null)
                    {
                        errors.Add(new DynamicMeshError() { errorType = DynamicMeshErrorType.BAD_SIDES, element = cIdx });
                    }
                }
                else if (CellTypes[cIdx] == CellType.CELL_1D_REACH)
                {
                    if (CellSides[cIdx] == null)
                    {
                        errors.Add(new DynamicMeshError() { errorType = DynamicMeshErrorType.BAD_SIDES, element = cIdx });
                    }
                    else
                    {
                        Cell1DSide info = CellSides[cIdx];
                        if (info.SideUpstream == null || info.SideUpstream.Count == 0 ||
                            info.SideDownstream == null || info.SideDownstream.Count == 0 ||
                            info.SideLeft == null || info.SideLeft.Count == 0 ||
                            info.SideRight == null || info.SideRight.Count == 0
                            )
                        {
                            errors.Add(new DynamicMeshError() { errorType = DynamicMeshErrorType.BAD_SIDES, element = cIdx });
                        }
                    }
                }
                else if (CellTypes[cIdx] != CellType.CELL_1D_JUNCTION)
                {
                    errors.Add(new DynamicMeshError() { errorType = DynamicMeshErrorType.BAD_CELL_TYPE, element = cIdx });
                }
            }
        }
        #endregion

        #region SlidingMesh

        /// <summary>
        /// Adds one FIXED-mode constraint per live conceptual face, tagged with that face index as
        /// its arc, then snaps nodes and faces. Existing constraints are kept, and the new ones are
        /// appended after them.
        /// </summary>
        public void SnapToConceptualMesh(ConceptualMesh cmesh, double tolerance = 1.0E-7)
        {
            for(int i = 0; i < cmesh.FaceCount; i++)
            {
                if(cmesh.FaceDeleted[i])
                {
                    continue;
                }
                constraints.Add(cmesh.FaceSmoothLine[i], i, VirtualConstraints.ConstraintMode.FIXED);
            }
            // Snapping runs over all constraints, old and new alike.
            SnapToConstraints(tolerance);
        }

        /// <summary>
        /// Clears all constraint ties, then ties nodes to any constraint polyline within a
        /// tolerance relative to that polyline's length. Faces are tied when both ends land on the
        /// same constraint. When a node is near several polylines, the later constraint index wins.
        /// FIXED and FREE nodes are not reset, but a FIXED node close to a polyline is reassigned
        /// to it.
        /// </summary>
        public void SnapToConstraints(double tolerance = 1.0E-7)
        {
            //Clear existing
            for(int nIdx = 0; nIdx < NodeCount; nIdx++)
            {
                if(NodeDeleted[nIdx])
                {
                    continue;
                }
                if(NodeConstraints[nIdx] >= 0)
                {
                    NodeConstraints[nIdx] = ConstraintState.FREE;
                }
            }
            for (int nIdx = 0; nIdx < FaceCount; nIdx++)
            {
                if (FaceDeleted[nIdx])
                {
                    continue;
                }
                if (FaceConstraints[nIdx] >= 0)
                {
                    FaceConstraints[nIdx] = ConstraintState.FREE;
                }
            }

            // Faces touching a snapped node are collected across all constraints. The set is never
            // cleared, so faces found for earlier constraints are checked again on later passes.
            HashSet<int> checkedEdges = new HashSet<int>();
            for (int iconstraint = 0; iconstraint < constraints.Count; iconstraint++)
            {
                Polyline polyline = constraints[iconstraint].polyline;
                // The tolerance scales with polyline length. For example, tolerance 1e-7 on a
                // polyline 1000 long gives a snap distance of 1e-4.
                double eTolerance = tolerance * polyline.Length;
                Extent ext_orig = polyline.Extent;
                // The polyline extent is padded by the tolerance so nodes just outside its
                // bounding box can still be found.
                Extent ext = new Extent(ext_orig.MinX - eTolerance, ext_orig.MaxX + eTolerance, ext_orig.MinY - eTolerance, ext_orig.MaxY + eTolerance);

                //Sel nodes within extent
                foreach (var nIdx in SelectNodesByExtent(ext))
                {
                    // Projection distance decides the snap, and the projected point becomes the
                    // node's cached position along the constraint.
                    var nearest = polyline.NearestPointOnPolyline(NodePoints[nIdx], out var dist);
                    if (dist < eTolerance)
                    {
                        NodeConstraints[nIdx] = (ConstraintState)iconstraint;
                        NodePointOnConstraint[nIdx] = nearest;
                        var fit = NodeToEdges(nIdx);
                        foreach (var fIdx in fit)
                        {
                            checkedEdges.Add(fIdx);
                        }
                    }
                }

                foreach (var fIdx in checkedEdges)
                {
                    var e1 = FaceNodes[fIdx].A;
                    var e2 = FaceNodes[fIdx].B;
                    var l1 = NodeConstraints[e1];
                    // Faces with an end that is not on a constraint are left as they are.
                    if (l1 < 0)
                    {
                        continue;
                    }
                    if (l1 != NodeConstraints[e2])
                    {
                        continue;
                    }
                    var p = constraints[(int)l1].polyline;
                    var length = FaceLength(fIdx);
                    // Distance between the two ends measured along the polyline, as opposed to the
                    // straight face length.
                    var PointDist = Math.Abs(p.DistanceAlong(NodePointOnConstraint[e1]) - p.DistanceAlong(NodePointOnConstraint[e2]));

                    // The face is tied only when the path along the polyline is shorter than 1.5
                    // times its straight length. For a face of length 10, an along-distance of 12
                    // ties it and 20 does not. This rejects faces whose ends sit on the same
                    // polyline far apart along it, such as a chord across a bend or loop.
                    if (PointDist < 1.5 * length)
                    {
                        FaceConstraints[fIdx] = l1;
                    }
                }
            }
        }


        /// <summary>
        /// Refreshes cached positions for the given nodes, or for every valid node when the list is
        /// null.
        /// </summary>
        public void UpdatePointOnPolylineMANY(List<int> nodes = null)
        {
            nodes ??= ValidNodes();
            foreach (int nIdx in nodes) UpdatePointOnPolyline(nIdx);
        }

        /// <summary>
        /// Recomputes a node's cached position by projecting its current point onto its own
        /// constraint. Deleted, FIXED and FREE nodes are set to null.
        /// </summary>
        public void UpdatePointOnPolyline(int nIdx)
        {
            if (NodeDeleted[nIdx] || NodeConstraints[nIdx] < 0)
            {
                NodePointOnConstraint[nIdx] = PointOnPolyline.NullPointOnPolyline;
                return;
            }
            NodePointOnConstraint[nIdx] = constraints[(int)NodeConstraints[nIdx]].polyline.NearestPointOnPolyline(NodePoints[nIdx]);
        }

        /// <summary>
        /// Gives a node's position on a given constraint. Nodes already on that constraint return
        /// the cached value. FIXED nodes are projected and accepted only within an absolute
        /// tolerance, default 1e-3. Everything else gets NullPointOnPolyline.
        /// </summary>
        public PointOnPolyline GetNodePointOnConstraint(int nIdx, int constraint, double tolerance = 1.0E-3)
        {
            if ((int)NodeConstraints[nIdx] == constraint)
            {
                return NodePointOnConstraint[nIdx];
            }
            if (NodeConstraints[nIdx] == ConstraintState.FIXED)
            {
                var pop = constraints[constraint].polyline.NearestPointOnPolyline(NodePoints[nIdx], out var dist);
                if (dist <= tolerance)
                {
                    return pop;
                }
            }
            return PointOnPolyline.NullPointOnPolyline;
        }

        /// <summary>
        /// Fills positions on a constraint for both ends of a face, so the face's stretch of
        /// polyline can be cut out. Nodes on the constraint use their cached value and others are
        /// projected. Every result has its Point replaced by the exact node point.
        /// </summary>
        public void GetPairNodePointOnConstraint(Duple<int> nodes, int constraint, out Duple<PointOnPolyline> pops)
        {
            pops = default;
            for (int idx = 0; idx < 2; idx++)
            {
                var nIdx = nodes[idx];
                PointOnPolyline res = default;
                if ((int)NodeConstraints[nIdx] == constraint)
                {
                    res = NodePointOnConstraint[nIdx];
                }
                else
                {
                    var cons = constraints[constraint];
                    // A polyline whose first and last points coincide is a closed loop, so a node
                    // sitting at the join could be at the start or at the end.
                    if (cons.polyline.First() == cons.polyline.Last())
                    {
                        if (cons.polyline.First().DistanceSquaredTo(NodePoints[nIdx]) < 1.0E-10)
                        {
                            // The ambiguity is settled by the other end of the face. If the other
                            // node projects into the first half of the loop, this node is taken as
                            // the start, otherwise as the end. On a loop of length 100, another
                            // node at 30 gives 0.3, so the start is used; at 80 the end is used.
                            var otherp = cons.polyline.NearestPointOnPolyline(NodePoints[nodes[1 - idx]]);
                            var dist = cons.polyline.DistanceAlong(otherp) / cons.polyline.Length;
                            if (dist < 0.5)
                            {
                                res = cons.polyline.FirstPointOnPolyline();
                            }
                            else
                            {
                                res = cons.polyline.LastPointOnPolyline();
                            }
                        }
                        else
                        {
                            res = cons.polyline.NearestPointOnPolyline(NodePoints[nIdx]);
                        }
                    }
                    else
                    {
                        res = cons.polyline.NearestPointOnPolyline(NodePoints[nIdx]);
                    }
                }
                // The node coordinates replace the projected point, so later geometry meets the
                // node exactly even if the projection was slightly off.
                res.Point = NodePoints[nIdx];
                pops[idx] = res;
            }
        }

        /// <summary>
        /// Linear scan over every node index, yielding those inside the extent.
        /// </summary>
        IEnumerable<int> SelectNodesByExtent(Extent ext)
        {
            for (int nIdx = 0; nIdx < NodeCount; nIdx++)
            {
                if (ext.Contains(NodePoints[nIdx]))
                {
                    yield return nIdx;
                }
            }
        }

        /// <summary>
        /// Valid nodes that are tied to a constraint index. FIXED and FREE nodes are excluded.
        /// </summary>
        public List<int> SlideNodes()
        {
            List<int> toReturn = new();
            foreach (int nIdx in ValidNodes())
            {
                if (NodeConstraints[nIdx] >= 0)
                {
                    toReturn.Add(nIdx);
                }
            }
            return toReturn;
        }

        /// <summary>
        /// Nodes that may be repositioned: FREE nodes, plus nodes on constraints in
        /// SLIDE_ADD_REMOVE mode. FIXED nodes and nodes on constraints in other modes are left out.
        /// </summary>
        public List<int> MovableNodes()
        {
            List<int> toReturn = new();
            foreach (var nIdx in ValidNodes())
            {
                var cLevel = NodeConstraints[nIdx];
                if (cLevel == ConstraintState.FREE)
                {
                    toReturn.Add(nIdx);
                }
                else if (cLevel != ConstraintState.FIXED && cLevel >= 0)
                {
                    // Only reached for non-negative levels, so the constraints indexer receives a
                    // real index.
                    var constraint = constraints[(int)cLevel];
                    if (constraint.mode == VirtualConstraints.ConstraintMode.SLIDE_ADD_REMOVE)
                    {
                        toReturn.Add(nIdx);
                    }
                }
            }
            return toReturn;
        }

        /// <summary>
        /// Chains faces of a conceptual mesh into longer polylines by following runs through nodes
        /// of degree 2, one result per run. It reads only cmesh. From each unvisited face it walks
        /// forward with orient 0, then backward with orient 1, marking faces as visited so none
        /// appears in two results.
        /// </summary>
        public List<Polyline> ContiguousPolylines(ConceptualMesh cmesh)
        {
            List<Polyline> toReturn = new List<Polyline>();
            HashSet<int> visitedFaces = new HashSet<int>();
            for(int fIdx = 0; fIdx < cmesh.FaceCount; fIdx++)
            {
                if (cmesh.FaceDeleted[fIdx] || visitedFaces.Contains(fIdx))
                {
                    continue;
                }
                List<Polyline> subLines = new List<Polyline>();
                for (byte orient = 0; orient < 2; orient++)
                {
                    var he = new HalfEdge(fIdx, orient);
                    do
                    {
                        if (!visitedFaces.Contains(he.fIdx))
                        {
                            Polyline toAdd = cmesh.FaceSmoothLine[he.fIdx];
                            // A face met in the direction opposite to the walk is cloned before
                            // reversal, so the conceptual mesh's own line is not changed.
                            if (he.orient != orient)
                            {
                                toAdd = toAdd.Clone();
                                toAdd.Reverse();
                            }
                            subLines.Add(toAdd);
                            visitedFaces.Add(he.fIdx);
                        }
                        // The run stops at a node that branches or ends. The while condition also
                        // stops it when a closed loop comes back to a visited face.
                        if (cmesh.NodeDegree(cmesh.HalfEdgeNodeForward(he)) != 2)
                        {
                            break;
                        }
                        he = cmesh.HalfEdgeNext(he);
                    }
                    while (!visitedFaces.Contains(he.fIdx));
                    // Reversing after each direction puts the backward pieces ahead of the forward
                    // ones before concatenation.
                    subLines.Reverse();
                }
                toReturn.Add(Polyline.Concatenate(subLines));
            }
            return toReturn;
        }

        /// <summary>
        /// Slides a node toward an arbitrary point by first projecting that point onto the node's
        /// constraint. The node must be on a constraint index. A target equal to the current
        /// position returns false without moving.
        /// </summary>
        public bool SlideNode(int nIdx, Point p)
        {
            if (p == NodePoints[nIdx])
            {
                return false;
            }
            // A FIXED or FREE node would give a negative index here, so this overload is only
            // meant for sliding nodes.
            var constraintNum = (int)NodeConstraints[nIdx];
            var constraint = constraints[constraintNum];
            var pline = constraint.polyline;
            var pop = pline.NearestPointOnPolyline(p);
            return SlideNode(nIdx, pop);
        }
        /// <summary>
        /// Moves a node to a position on its constraint and returns whether it moved. With check
        /// on, the move is rejected if it would invert an adjacent cell or leave the interval
        /// computed by SlideNodeBounds. On success the cached position is updated and MovePoint
        /// rebuilds the curved geometry of adjacent faces.
        /// </summary>
        public bool SlideNode(int nIdx, PointOnPolyline pop, bool check = true)
        {
            // Keeps the node a tenth of the gap away from its neighbours along the constraint;
            // SlideNodeBounds explains how it is used.
            var bufferRelative = 0.1;

            if (pop.Point == NodePoints[nIdx])
            {
                return false;
            }

            if (check)
            {
                if (!CheckValidMove(nIdx, pop.Point))
                {
                    return false;
                }
                var constraint = constraints[(int)NodeConstraints[nIdx]];
                var pline = constraint.polyline;
                SlideNodeBounds(nIdx, out var pline_start, out var pline_end, bufferRelative);
                // A zero-width interval leaves no room to move.
                if (pline_start == pline_end)
                {
                    return false;
                }
                // Bounds are distances along the polyline, so the target is compared in the same
                // units.
                var curDist = pline.DistanceAlong(pop);
                if (curDist < pline_start || curDist > pline_end)
                {
                    return false;
                }
            }

            // Written before MovePoint so that constrained face geometry rebuilt inside MovePoint
            // uses the new position.
            NodePointOnConstraint[nIdx] = pop;
            // The base geometry check is skipped here: with check on, CheckValidMove has already
            // run, and with check off the caller asked for no checking.
            MovePoint(nIdx, pop.Point, false);
            return true;
        }

        /// <summary>
        /// Computes the allowed range, as distances along the node's constraint, for sliding a node
        /// between its neighbours on the same constraint. A neighbour on the same constraint uses
        /// its cached position. A neighbour on another level, such as a FIXED end, is projected
        /// onto this polyline. The range is then pulled in from each neighbour by a buffer so nodes
        /// cannot meet.
        /// </summary>
        public void SlideNodeBounds(int nIdx, out double lowerDist, out double upperDist, double bufferRelative = 0.1, double bufferAbsolute = -1)
        {
            var constraint = constraints[(int)NodeConstraints[nIdx]];
            var pline = constraint.polyline;
            var pcur = NodePointOnConstraint[nIdx];
            var curDist = pline.DistanceAlong(pcur);

            lowerDist = -1; 
            upperDist = -1;
            double averageSpacing = 0;

            // If several neighbours lie on the same side, the last one visited sets the bound. The
            // -1 initial values stand for "no neighbour" because real distances are never
            // negative.
            foreach (var fIdx in NodeToEdges(nIdx))
            {
                if (FaceConstraints[fIdx] != NodeConstraints[nIdx])
                {
                    continue;
                }
                // Sums half the target length of each constrained face. With two faces of target
                // length 10 this gives 10, the average spacing.
                averageSpacing += 0.5 * FaceTargetLength[fIdx];
                var otherNode = FaceNodes[fIdx].A == nIdx ? FaceNodes[fIdx].B : FaceNodes[fIdx].A;
                PointOnPolyline pop;
                if (NodeConstraints[otherNode] != NodeConstraints[nIdx])
                {
                    pop = pline.NearestPointOnPolyline(NodePoints[otherNode]);
                }
                else
                {
                    pop = NodePointOnConstraint[otherNode];
                }
                var otherDist = pline.DistanceAlong(pop);

                if (otherDist < curDist)
                {
                    lowerDist = otherDist;
                }
                else if (otherDist > curDist)
                {
                    upperDist = otherDist;
                }
                else
                {
                    // Two nodes at the same distance along the constraint leave no direction to
                    // slide, so this is treated as a broken state.
                    throw new Exception("Point along arc have slid on top of each other");
                }
            }

            // A negative absolute buffer means it is derived from the spacing. With bufferRelative
            // 0.1 and spacing 10 it becomes 1.
            if (bufferAbsolute < 0)
            {
                bufferAbsolute = bufferRelative * averageSpacing;
            }

            bool haveLowerBound = true;
            bool haveUpperBound = true;
            // Without a neighbour below, the range runs to the polyline start and is not shrunk.
            if (lowerDist < 0)
            {
                haveLowerBound = false;
                lowerDist = 0;
            }
            if (upperDist < 0)
            {
                haveUpperBound = false;
                upperDist = pline.Length;
            }

            var prevLower = lowerDist;
            if(haveLowerBound)
            {
                // The lower bound moves toward the node by the larger of a fractional step and the
                // absolute buffer, but never past the node. Worked example: lower 20, node 30,
                // upper 50, relative 0.1, absolute 1 gives max(0.9·20 + 0.1·30, 21) = 21, and
                // min(30, 21) = 21.
                var lowerWBuffer = (1 - bufferRelative) * lowerDist + bufferRelative * Math.Min(upperDist, curDist);
                var lowerBuffer = lowerDist + bufferAbsolute;
                lowerDist = Math.Min(curDist, Math.Max(lowerWBuffer, lowerBuffer));
            }
            if(haveUpperBound)
            {
                // Same for the upper bound, using the already-updated lower bound. Continuing the
                // example: max(0.9·50 + 0.1·30, 49) is not used; min(48, 49) = 48, then max(30,
                // 48) = 48, so the allowed range is 21 to 48.
                var upperWBuffer = (1 - bufferRelative) * upperDist + bufferRelative * Math.Max(lowerDist, curDist);
                var upperBuffer = upperDist - bufferAbsolute;
                upperDist = Math.Max(curDist, Math.Min(upperWBuffer, upperBuffer));
            }
        }

        /// <summary>
        /// Moves a node through the base mesh and then keeps the cached face geometry in step.
        /// Constrained faces get their polyline subsection recomputed, with a fallback to straight
        /// if it conflicts. Unconstrained faces with cached geometry have that geometry warped to
        /// the new end point. If the base move is refused, nothing here changes.
        /// </summary>
        public override bool MovePoint(int nIdx, Point p, bool check = true)
        {
            if (!base.MovePoint(nIdx, p, check))
            {
                return false;
            }
            //Update Polyline Geometry
            foreach (var he in NodeToHalfEdges(nIdx))
            {
                // Constrained faces follow their constraint, so their geometry is rebuilt from
                // scratch rather than stretched.
                if (FaceConstraints[he.fIdx] >= 0)
                {
                    FaceSmoothLine[he.fIdx] = ComputeValidSubFaceGeometry(he.fIdx);
                }
                else
                {
                    // Straight faces (null) need no update because they are derived from the node
                    // points when read.
                    Polyline pline = FaceSmoothLine[he.fIdx];
                    if (pline != null)
                    {
                        // orient picks which end of the stored polyline belongs to this node. The
                        // new point goes in that slot, and NullPoint is passed for the end that
                        // stays.
                        if (he.orient == 0)
                        {
                            pline.Warp(p, Point.NullPoint);
                        }
                        else
                        {
                            pline.Warp(Point.NullPoint, p);
                        }
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Tests whether moving the node to pnt keeps every surrounding cell non-inverted. For each
        /// pair of consecutive half-edges in the sorted fan that bounds a cell, pnt must lie
        /// strictly left of the line between their far nodes. Cells with more than three sides also
        /// check the next nodes ahead and behind, to avoid concave shapes. Fan gaps with no cell
        /// are skipped.
        /// </summary>
        public override bool CheckValidMove(int nIdx, Point pnt)
        {
            //Check geometry
            var faceFan = NodeToSortedHalfEdges(nIdx);
            // The fan is sorted around the node, and the modulo wraps the last half-edge back to
            // the first to close the loop.
            for (int i = 0; i < faceFan.Count; i++)
            {
                var c_cell = HalfEdgeToCell(faceFan[i]);
                if (c_cell < 0)
                {
                    continue;
                }
                var next_idx = (i + 1) % faceFan.Count;
                var n1 = HalfEdgeNodeForward(faceFan[i]);
                var n2 = HalfEdgeNodeForward(faceFan[next_idx]);
                if (!CheckLeftOfLine(n1,n2))
                {
                    return false;
                }
                if(CellNumSides(c_cell) > 3)
                {
                    //Check the ahead one, to prevent concave things
                    var n4 = HalfEdgeNodeForward(HalfEdgeNext(faceFan[i]));
                    // Compares against the node one step further around the cell, so a quad or
                    // larger cell is not made concave at the moved node.
                    if(!CheckLeftOfLine(n1, n4))
                    {
                        return false;
                    }
                    //Check the behind one
                    var n4n = HalfEdgeNodeBack(HalfEdgePrev(HalfEdgeFlip( faceFan[next_idx])));
                    if (!CheckLeftOfLine(n4n, n2))
                    {
                        return false;
                    }
                }
            }
            return true;
            //preference 2: prevent inside out
            bool CheckLeftOfLine(int n1, int n2)
            {
                var a = NodePoints[n1];
                var b = NodePoints[n2];
                // A positive orientation of pnt, a, b means pnt is left of the directed line a→b.
                // Zero means collinear, which is also rejected.
                return NativePredicates.CounterClockwise(pnt, a, b) > 0;
            }
        }

        /// <summary>
        /// Writes a debug command list to a fixed file. The list contains a SET entry holding this
        /// mesh and a PYTHON entry holding a plotting script. A caller-supplied list gets these two
        /// entries appended, so it is changed in place.
        /// </summary>
        public void DumpToJson(List<object> commands = null)
        {
            var path = @"C:\Temp\cmd.json";
            using (FileStream fs = File.Create(path))
            {
                // Add some information to the file.
                var _options = new JsonSerializerOptions
                {
                    WriteIndented = true,
                    NumberHandling = JsonNumberHandling.AllowNamedFloatingPointLiterals,
                    Converters = { new TinJsonConverter() }
                };
                commands ??= new List<object>();
                // The mesh is stored as an object. It serializes through SlidingMeshJsonConverter,
                // which is attached by attribute, so the face output includes smoothStringXY for
                // the plot.
                commands.Add(new List<object> { "SET", "g_raw", this });
                commands.Add(new List<object> { "PYTHON", "\r\ng=json_to_mesh(g_raw)\r\nfig,ax=plt.subplots(num=1,clear=1)\r\nax.set_adjustable('datalim')\r\ng.plot_nodes(ax = ax)\r\ng.plot_edges(ax = ax, color = 'm', subedges='smoothStringXY')\r\ng.plot_cells(ax = ax, color = 'orange', alpha = 0.4, zorder = -1)\r\n" });

                // NaN and Infinity are written as named literals, so values such as unset
                // coordinates do not abort serialization.
                JsonSerializer.Serialize(fs, commands, options: _options);
            }
        }
        /// <summary>
        /// Builds a standalone Mesh from this mesh, keeping indices one-to-one. Cells copy their
        /// face indices. Faces copy their cells, end points and interior curve points. Face points
        /// list their faces in bearing order. Cells with negative area are reversed to
        /// counterclockwise, and the perimeter comes from the outer boundary when one can be
        /// extracted.
        /// </summary>
        public Mesh ToMesh()
        {
            // Any negative cell id, such as the -99 default, becomes -1, the form Mesh uses for a
            // missing side.
            int NoDataConv(int cf) => cf >= 0 ? cf : -1;

            // An alias of this mesh.
            SlidingMesh otherMesh = this;
            int cellCount = otherMesh.CellCount;
            int faceCount = otherMesh.FaceCount;
            int nodeCount = otherMesh.NodeCount;
            SpatialIndex<int> cellIndex = otherMesh.CellIndex();

            Mesh toReturn = new Mesh();

            // Every index slot is allocated, so element indices are the same in both meshes.
            toReturn.Cells = new Cell[cellCount];
            toReturn.Faces = new Face[faceCount].ToList();
            toReturn.FacePoints = new FacePoint[nodeCount].ToList();
            for (int cIdx = 0; cIdx < cellCount; cIdx++)
            {
                var cell = new Cell();

                List<HalfEdge> halfEdges = otherMesh.CellFaces[cIdx];
                var faceMemory = new int[halfEdges.Count];
                cell.Faces = faceMemory;
                for (int i = 0; i < halfEdges.Count; i++)
                {
                    var halfEdge = halfEdges[i];
                    faceMemory[i] = halfEdge.fIdx;
                }
                toReturn.Cells[cIdx] = cell;
            }

            for (int fIdx = 0; fIdx < faceCount; fIdx++)
            {
                var newFace = new Face();
                var fNum = otherMesh.FaceCells[fIdx];
                var fNodes = otherMesh.FaceNodes[fIdx];

                //Populate Face Internal Points
                var line = otherMesh.FaceSmoothLine[fIdx];
                // Only curved faces get interior points, which are the smooth line without its two
                // end points.
                if (line != null && line.Count > 2)
                {
                    newFace.InternalPoints = line.GetRange(1, line.Count - 2);
                }
                // A face with no cell on side A is flipped so that cellA is always the real cell
                // and cellB is -1. The end points are swapped and the interior points reversed so
                // the geometry still runs from fpA to fpB.
                if (fNum.A < 0)
                {
                    newFace.cellB = -1;
                    newFace.cellA = fNum.B;
                    newFace.fpA = fNodes.B;
                    newFace.fpB = fNodes.A;
                    newFace.InternalPoints?.Reverse();
                }
                else
                {
                    newFace.cellA = fNum.A;
                    newFace.cellB = NoDataConv(fNum.B);
                    newFace.fpA = fNodes.A;
                    newFace.fpB = fNodes.B;
                }
                toReturn.Faces[fIdx] = newFace;
            }

            //Make Face Points
            for (int nIdx = 0; nIdx < nodeCount; nIdx++)
            {
                var newNode = new FacePoint(otherMesh.NodePoints[nIdx]);
                // This array only sets the length. The next loop overwrites its entries in bearing
                // order, which works because a node has as many incident edges as half-edges.
                newNode.Faces = otherMesh.NodeToEdges(nIdx);
                toReturn.FacePoints[nIdx] = newNode;
            }

            //Make Face Point Face arrays (face order depends on Faces)
            for (int nIdx = 0; nIdx < nodeCount; nIdx++)
            {
                var facePoint = toReturn.FacePoints[nIdx];
                // Half-edges around the node are sorted by bearing so faces come out in angular
                // order.
                var curNodeHalfEdges = NodeToHalfEdges(nIdx).OrderBy(HalfEdgeBearing).ToList();

                //Find island start
                int firstIdIdx = 0;
                // For a node on the mesh boundary, the list is rotated to start at the first
                // half-edge with no cell across it. Four half-edges with the boundary one at index
                // 2 become the order 2, 3, 0, 1. Interior nodes keep the bearing order starting at
                // index 0.
                for (int i = 0; i < curNodeHalfEdges.Count; i++)
                {
                    var oppCell = otherMesh.HalfEdgeToOppositeCell(curNodeHalfEdges[i]);
                    if (oppCell < 0)
                    {
                        firstIdIdx = i;
                        break;
                    }
                }

                int curMeshIdx = 0;
                for (int i = firstIdIdx; i < curNodeHalfEdges.Count; i++)
                {
                    facePoint.Faces[curMeshIdx] = curNodeHalfEdges[i].fIdx;

                    curMeshIdx++;
                }
                for (int i = 0; i < firstIdIdx; i++)
                {
                    facePoint.Faces[curMeshIdx] = curNodeHalfEdges[i].fIdx;

                    curMeshIdx++;
                }
                toReturn.FacePoints[nIdx] = facePoint;
            }

            // Collects faces of reversed cells so each has its end points swapped exactly once,
            // even when it borders two reversed cells.
            HashSet<int> reversedFaces = new HashSet<int>();
            //Make sure cell polygons are CounterClockwise.  Also form the CellPolygons field
            for (int cIdx = 0; cIdx < cellCount; cIdx++)
            {
                Cell cell = toReturn.Cells[cIdx];
                // Signed area. A negative value means the face order runs clockwise.
                double cSize = toReturn.CellSimpleArea(cIdx);
                if (cSize < 0) //We are making assumption that a cell's area greater than 0 means it's CCW
                {
                    // The cast depends on cell.Faces having been set to an int array above.
                    Array.Reverse((int[])cell.Faces);
                    //Iterate over cfIdx and reverse again the ones which have yet to be reversed
                    for (int i = 0; i < cell.Faces.Count; i++)
                    {
                        var fIdx = cell.Faces[i];
                        reversedFaces.Add(fIdx);
                    }
                }
                // Cell centres use the curved-aware centre when any face is curved.
                toReturn.Cells[cIdx].Point = otherMesh.ComputeCellCenter(cIdx);
            }
            // Swapping after all cells are done keeps the area test above independent of earlier
            // swaps.
            foreach (var fIdx in reversedFaces)
            {
                var currentFace = toReturn.Faces[fIdx];
                var temp = currentFace.fpA;
                currentFace.fpA = currentFace.fpB;
                currentFace.fpB = temp;
                toReturn.Faces[fIdx] = currentFace;
            }

            //Set perimeter
            if (TryExtractBoundaryComplexPolygon(out var cPoly))
            {
                // The outer ring of the boundary polygon is forced counterclockwise before it
                // becomes the perimeter.
                var boundary = cPoly.OuterRing.Polygon;
                boundary.EnsureCounterClockwise();
                toReturn.Perimeter = boundary;
            }
            else
            {
                // Without an extractable boundary, the perimeter falls back to the rectangle
                // around all node points.
                toReturn.Perimeter = Polygon.FromExtent(Extent.Union(otherMesh.NodePoints));
            }
            // Init runs last, after every array has been filled.
            toReturn.MeshCompletionState = MeshStatus.Complete;
            toReturn.Init();

            return toReturn;
        }


        /// <summary>
        /// Gives each face the conceptual arc of its constraint (-1 if unconstrained) and each cell
        /// the conceptual region it lies in. Seeds come from constrained faces with a FIXED end:
        /// that end is matched to the nearest conceptual node to learn whether the face runs with
        /// or against its arc, and each side's cell gets the region on that side of the arc. A
        /// flood fill then spreads regions across unconstrained faces only. Cells that cannot be
        /// reached stay -1.
        /// </summary>
        public void LabelMesh(ConceptualMesh cmesh, out List<int> cellRegions, out List<int> faceArcs)
        {
            faceArcs = new List<int>(FaceCount);
            Queue<int> cellQueue = new Queue<int>();
            cellRegions = new List<int>(CellCount);
            // Copied into a local because out parameters cannot be captured by the local function.
            var locCellRegions = cellRegions;

            // A cell is labelled once and queued once. The first region to reach it wins, and
            // later attempts are ignored.
            void QueueCell(int cIdx, int regionIdx)
            {
                if (locCellRegions[cIdx] >= 0) return;
                locCellRegions[cIdx] = regionIdx;
                cellQueue.Enqueue(cIdx);
            }

            for (int i = 0; i < CellCount; i++)
            {
                cellRegions.Add(-1);
            }

            // Built once and passed by ref so FindNearestNode can reuse it for every lookup.
            var nIndex = cmesh.PointIndex();
            for (int fIdx = 0; fIdx < FaceCount; fIdx++)
            {
                // Unconstrained faces get no arc, and they are the only faces the flood fill can
                // cross.
                var cLevel = FaceConstraints[fIdx];
                if (cLevel < 0)
                {
                    faceArcs.Add(-1);
                    continue;
                }
                var constr = constraints[(int)cLevel];
                int constrArc = constr.arcIdx;
                faceArcs.Add(constrArc);
                int orient = -1;
                // Only FIXED ends are matched to conceptual nodes. Faces in the middle of an arc
                // keep orient -1 and are skipped. Example: face nodes (5, 9) with node 5 FIXED and
                // nearest conceptual node 3. Arc nodes (3, 7) give orient 0, arc nodes (7, 3) give
                // orient 1, and any other pair throws.
                for (int i = 0; i < 2 && orient < 0; i++)
                {
                    int nIdx = FaceNodes[fIdx][i];
                    if (NodeConstraints[nIdx] != ConstraintState.FIXED) continue;
                    int toIdx = cmesh.FindNearestNode(NodePoints[nIdx], ref nIndex, 0);
                    if (cmesh.FaceNodes[constrArc][i] == toIdx)
                    {
                        orient = 0;
                    }
                    else if (cmesh.FaceNodes[constrArc][1 - i] == toIdx)
                    {
                        orient = 1;
                    }
                    else
                    {
                        throw new DynamicMeshException("Arc nodes did not match up face nodes");
                    }
                }
                if (orient < 0) continue;
                for (int k = 0; k < 2; k++)
                {
                    // With orient 1 the face runs against the arc, so its side k maps to the arc's
                    // opposite side.
                    var localOrient = (k + orient) % 2;
                    if (FaceCells[fIdx][k] >= 0)
                    {
                        // A sliding cell against an arc side with no conceptual region means the
                        // two meshes disagree, so this throws.
                        if (cmesh.FaceCells[constrArc][localOrient] < 0)
                            throw new DynamicMeshException("SlidingMesh cell not owned by a ConceptualMesh region");
                        QueueCell(FaceCells[fIdx][k], cmesh.FaceCells[constrArc][localOrient]);
                    }
                }
            }
            // Breadth-first flood fill. Constrained faces act as walls, so each region stays
            // inside its arcs.
            while (cellQueue.Count > 0)
            {
                int c_cIdx = cellQueue.Dequeue();
                int outCIdx = cellRegions[c_cIdx];
                foreach (var he in CellFaces[c_cIdx])
                {
                    if (faceArcs[he.fIdx] >= 0) continue;
                    int otherIdx = HalfEdgeToOppositeCell(he);
                    if (otherIdx < 0) continue;
                    QueueCell(otherIdx, outCIdx);
                }
            }
            return;
        }


        /// <summary>
        /// Picks a centre for a cell. If any face has curved geometry (more than two points), the
        /// curved-aware estimate is used. Otherwise a circumcenter nudged by the default clearance
        /// is used.
        /// </summary>
        public Point ComputeCellCenter(int cIdx)
        {
            foreach (var he in CellFaces[cIdx])
            {
                var arc = FaceSmoothLine[he.fIdx];
                if (arc != null && arc.Count > 2)
                {
                    return ComputeCellSmoothCenter(cIdx);
                }
            }
            return CellNudgedCircumcenter(cIdx, DefaultCircumcenterClearance);
        }

        /// <summary>
        /// Estimates a cell centre that follows curved faces. Quads and triangles use blended
        /// formulas that give the plain centroid when the sides are straight. Triangles fall back
        /// to the polygon centroid if the estimate lands outside. Other cells use the centroid of
        /// the curved polygon directly.
        /// </summary>
        public Point ComputeCellSmoothCenter(int cIdx)
        {
            Point returnVal;
            Polygon poly = CellSmoothPolygon(cIdx);
            var fList = CellFaces[cIdx];
            //Non-General Quadrilateral
            if (fList.Count == 4)
            {
                // The four faces are taken in cell order, so A and C are opposite sides and so are
                // B and D.
                Polyline A = GetFaceSmoothGeometry(fList[0].fIdx);
                Polyline B = GetFaceSmoothGeometry(fList[1].fIdx);
                Polyline C = GetFaceSmoothGeometry(fList[2].fIdx);
                Polyline D = GetFaceSmoothGeometry(fList[3].fIdx);
                // For a straight-sided parallelogram, the average of the midpoints of A and C is
                // the centre, and so is that of B and D.
                var p1 = 0.5 * (A.PointAtFraction(0.5).Point + C.PointAtFraction(0.5).Point);
                var p2 = 0.5 * (B.PointAtFraction(0.5).Point + D.PointAtFraction(0.5).Point);
                // The average of the end points of A and C is the average of the four corners,
                // which is the centre again for a parallelogram.
                var p3 = 0.25 * (A.First() + A.Last() + C.First() + C.Last());
                // p1 + p2 − p3 gives the centre for straight sides. Sides that bulge move the
                // midpoints and so shift the result with them.
                returnVal = p1 + p2 + -1.0 * p3;
            }
            else if (CellFaces[cIdx].Count == 3)
            {
                // A blend weight of one third.
                double back = 0.33333333333333;
                Polyline A = GetFaceSmoothGeometry(fList[0].fIdx);
                Polyline B = GetFaceSmoothGeometry(fList[1].fIdx);
                Polyline C = GetFaceSmoothGeometry(fList[2].fIdx);

                // p1 and p2 are A's start and end in the cell's direction, and p3 is B's end,
                // giving the three corners.
                var p1 = A[fList[0].orient == 0 ? 0 : A.Count - 1];
                var p2 = A[fList[0].orient == 0 ? A.Count - 1 : 0];
                var p3 = B[fList[1].orient == 0 ? B.Count - 1 : 0];

                // Each term mixes one corner with the midpoint of the side opposite it. For
                // straight sides each term equals the centroid: one third of p1 plus two thirds of
                // the midpoint of p2 and p3.
                var pp1 = (back * p1 + (1 - back) * B.PointAtFraction(0.5).Point);
                var pp2 = (back * p2 + (1 - back) * C.PointAtFraction(0.5).Point);
                var pp3 = (back * p3 + (1 - back) * A.PointAtFraction(0.5).Point);
                var pp4 = (back * (p1 + p2 + p3));
                // Three such terms minus twice the corner average give the centroid for straight
                // sides (3c − 2c = c).
                returnVal = pp1 + pp2 + pp3 + -2.0 * pp4;
                // Only the triangle estimate is checked for containment. A point outside the cell
                // is replaced by the centroid.
                if (!poly.Contains(returnVal))
                {
                    returnVal = poly.ComputeCentroid();
                }
            }
            else
            {
                returnVal = poly.ComputeCentroid();
            }

            return returnVal;
        }
        #endregion

        #region Merge
        /// <summary>
        /// Builds a fresh arc-to-constraint lookup from this mesh's constraints.
        /// </summary>
        public void MergeMesh(SlidingMesh other, double nodeTolerance = 1.0E-3)
        {
            Dictionary<int, int> arcToConstraint = null;
            MergeMesh(other, out int[] _, out var _, out var _, ref arcToConstraint, nodeTolerance);
        }
        public void MergeMesh(SlidingMesh other, ref Dictionary<int, int> arcToConstraint, double nodeTolerance = 1.0E-3)
        {
            MergeMesh(other, out var _, out var _, out var _, ref arcToConstraint, nodeTolerance);
        }

        /// <summary>
        /// The order matters. The constraint map is needed to remap node and face levels, and the
        /// node count is recorded before new nodes are added so face merging can tell old nodes
        /// from new ones. Faces must exist before cells can reference them.
        /// </summary>
        public void MergeMesh(SlidingMesh other, out int[] nodeMap, out HalfEdge[] faceMap, out int[] cellMap, ref Dictionary<int, int> arcToConstraint, double nodeTolerance = 1.0E-3)
        {
            MergeMeshConstraints(other, out int[] constraintMap, ref arcToConstraint);
            int origNodeCount = NodeCount;
            MergeMeshNodes(other, nodeTolerance, constraintMap, out nodeMap);
            MergeMeshFaces(other, origNodeCount, constraintMap, nodeMap, out faceMap);
            MergeMeshCells(other, faceMap, out cellMap);
        }
        /// <summary>
        /// Switches FIXED constraints to SLIDE_ADD_REMOVE wherever they run along a face with cells
        /// on both sides. Constraints along boundary faces stay as they are. One interior face is
        /// enough to change a constraint's mode.
        /// </summary>
        public void RelaxConstraintMode()
        {
            foreach (var fIdx in FaceIterator())
            {
                var constraint = FaceConstraints[fIdx];
                if (constraint < 0) continue;
                if (FaceCells[fIdx].A < 0 || FaceCells[fIdx].B < 0) continue;
                if (constraints[(int)constraint].mode != VirtualConstraints.ConstraintMode.FIXED) continue;
                constraints.SetMode((int)constraint, VirtualConstraints.ConstraintMode.SLIDE_ADD_REMOVE);
            }
        }
        /// <summary>
        /// Maps each constraint of the other mesh to one in this mesh, matched by conceptual arc
        /// index. A matching arc reuses the existing constraint without comparing polylines. An
        /// unknown arc is appended and added to the lookup, so later merges reuse it.
        /// </summary>
        protected void MergeMeshConstraints(SlidingMesh other, out int[] constraintMap, ref Dictionary<int, int> arcToConstraint)
        {
            constraintMap = new int[other.constraints.Count];//array of constraint index for other
            //Set up index mapping
            if (arcToConstraint == null)
            {
                // When this mesh has duplicate arc indices, the later constraint is the one used
                // in the lookup.
                arcToConstraint = new Dictionary<int, int>();
                for (int i = 0; i < constraints.Count; i++)
                {
                    arcToConstraint[constraints[i].arcIdx] = i;
                }
            }
            for (int i = 0; i < other.constraints.Count; i++)
            {
                var arcNum = other.constraints[i].arcIdx;
                if (!arcToConstraint.TryGetValue(arcNum, out int mergedLevel))
                {
                    //Add in the New constraint polyline wholesale
                    mergedLevel = constraints.Add(other.constraints[i]);
                    // Recorded immediately so another incoming constraint with the same arc maps
                    // to the one just added.
                    arcToConstraint[arcNum] = mergedLevel;
                }
                constraintMap[i] = mergedLevel;
            }
        }

        /// <summary>
        /// Maps every node of the other mesh to a node here. A live node within nodeTolerance of an
        /// existing node reuses the nearest one. Otherwise it is copied, with its constraint level
        /// remapped. Deleted nodes map to -1.
        /// </summary>
        public void MergeMeshNodes(SlidingMesh other, double nodeTolerance, int[] constraintMap, out int[] nodeMap)
        {
            nodeMap = new int[other.NodeCount];
            // The index is built once before the loop, so incoming nodes are matched only against
            // nodes that existed before the merge. Two incoming nodes closer than the tolerance
            // are both added.
            SpatialIndex<int> nodeIndex = PointIndex();
            //Add Node
            for (int nIdx = 0; nIdx < other.NodeCount; nIdx++)
            {
                if (other.NodeDeleted[nIdx])
                {
                    nodeMap[nIdx] = -1;
                    continue;
                }
                // The index only gives candidates, and the exact distance is checked below.
                var closeNodes = nodeIndex.GetElements(other.NodePoints[nIdx], nodeTolerance);

                double minDist = nodeTolerance;
                int minIdx = -1;
                foreach (var cnIdx in closeNodes)
                {
                    var d = other.NodePoints[nIdx].DistanceTo(NodePoints[cnIdx]);
                    // Distances equal to the best so far are accepted, so a later candidate at the
                    // same distance wins, and a node exactly at the tolerance still matches.
                    if (d > minDist)
                    {
                        continue;
                    }
                    minIdx = cnIdx;
                    minDist = d;
                }

                // A reused node keeps its own constraint state, and the incoming node's level is
                // dropped.
                if (minIdx >= 0)
                {
                    nodeMap[nIdx] = minIdx;
                    continue;
                }
                //Copy in node
                minIdx = AddNode(other.NodePoints[nIdx]);
                nodeMap[nIdx] = minIdx;
                // Constrained nodes keep their cached position. The constraint they are remapped
                // to is either the same polyline just copied in or the existing one for the same
                // arc.
                if (other.NodeConstraints[nIdx] >= 0)
                {
                    NodeConstraints[minIdx] = (ConstraintState)constraintMap[(int)other.NodeConstraints[nIdx]];
                    // The node becomes FIXED or FREE when the incoming node was.
                    NodePointOnConstraint[minIdx] = other.NodePointOnConstraint[nIdx];
                }
                else
                {
                    NodeConstraints[minIdx] = other.NodeConstraints[nIdx];
                }
            }
        }

        /// <summary>
        /// Maps every face of the other mesh to a half-edge here. When both ends map to nodes that
        /// existed before the merge and a face already joins them, it is reused and its target
        /// length and geometry are reconciled. Otherwise a new face is added with the remapped
        /// constraint, target length and geometry. Deleted faces map to a half-edge with face -1.
        /// </summary>
        public void MergeMeshFaces(SlidingMesh other, int origNodeCount, int[] constraintMap, int[] nodeMap, out HalfEdge[] faceMap)
        {
            faceMap = new HalfEdge[other.FaceCount];

            for (int fIdx = 0; fIdx < other.FaceCount; fIdx++)
            {
                if (other.FaceDeleted[fIdx])
                {
                    faceMap[fIdx] = new HalfEdge(-1, 0);
                    continue;
                }
                // These are node ids in this mesh after the node merge.
                int NewNode1 = nodeMap[other.FaceNodes[fIdx][0]];
                int NewNode2 = nodeMap[other.FaceNodes[fIdx][1]];
                HalfEdge newFace;
                //See if the face already exists
                if (NewNode1 <= origNodeCount && NewNode2 <= origNodeCount)
                {
                    //Have already added the face nodes, might be a match
                    newFace = NodesToHalfEdge(NewNode1, NewNode2);
                    // The half-edge found keeps its orientation, so cells copied later can combine
                    // it with their own orientation.
                    if (!newFace.IsNull())
                    {
                        faceMap[fIdx] = newFace;
                        // An unset target length takes the incoming value. Two set values are
                        // averaged, for example 4 and 6 give 5. An incoming -1 leaves the existing
                        // value alone.
                        if (FaceTargetLength[newFace.fIdx] < 0)
                        {
                            FaceTargetLength[newFace.fIdx] = other.FaceTargetLength[fIdx];
                        }
                        else
                        {
                            if (other.FaceTargetLength[fIdx] >= 0)
                            {
                                var meanFaceWidth = 0.5f * (FaceTargetLength[newFace.fIdx] + other.FaceTargetLength[fIdx]);

                                var relError = Math.Abs(FaceTargetLength[newFace.fIdx] - other.FaceTargetLength[fIdx]) / meanFaceWidth;
                                FaceTargetLength[newFace.fIdx] = meanFaceWidth;
                            }
                        }

                        // If the incoming face is straight but the existing one is curved, the
                        // existing face falls back to straight geometry, so a straight version on
                        // either side wins.
                        if ((other.FaceSmoothLine[fIdx] == null || other.FaceSmoothLine[fIdx].PointCount == 2) &&
                            FaceSmoothLine[newFace.fIdx] != null && FaceSmoothLine[newFace.fIdx].PointCount > 2)
                        {
                            // The reused face keeps its own constraint level.
                            FaceSmoothLine[newFace.fIdx] = FaceSimpleGeometry(newFace.fIdx);
                        }

                        continue;
                    }
                }

                //Create new
                newFace.fIdx = AddFace(NewNode1, NewNode2);
                newFace.orient = 0;
                // A new face is created in the other mesh's node order, so its orient is 0.
                FaceTargetLength[newFace.fIdx] = other.FaceTargetLength[fIdx];
                if (other.FaceConstraints[fIdx] >= 0)
                {
                    FaceConstraints[newFace.fIdx] = (ConstraintState)constraintMap[(int)other.FaceConstraints[fIdx]];
                }
                else
                {
                    FaceConstraints[newFace.fIdx] = other.FaceConstraints[fIdx];
                }
                // The incoming geometry is assigned as it is.
                FaceSmoothLine[newFace.fIdx] = other.FaceSmoothLine[fIdx];


                faceMap[fIdx] = newFace;
            }
        }

        /// <summary>
        /// Copies every live cell by looking up its faces through the face map. Cell type and side
        /// lists come along. Deleted cells map to -1.
        /// </summary>
        public void MergeMeshCells(SlidingMesh other, HalfEdge[] faceMap, out int[] cellMap)
        {
            cellMap = new int[other.CellCount];
            for (int cIdx = 0; cIdx < other.CellCount; cIdx++)
            {
                if (other.CellDeleted[cIdx])
                {
                    cellMap[cIdx] = -1;
                    continue;
                }

                var newCell = AddCell();
                foreach (var he in other.CellFaces[cIdx])
                {
                    var newFace = faceMap[he.fIdx];
                    // Face direction here XOR the cell's original direction. A reused face running
                    // the other way (orient 1) used by the cell with orient 0 gives orient 1.
                    CellAddFace(newCell, newFace.fIdx, (byte)(newFace.orient ^ he.orient));
                }
                //Copy over cell type info for new cell
                CellTypes[newCell] = other.CellTypes[cIdx];
                // The side lists are assigned, not rebuilt.
                CellSides[newCell] = other.CellSides[cIdx];
                cellMap[cIdx] = newCell;
            }
        }
        #endregion


        /// <summary>
        /// Assumes that the mesh connectivity matches up the same as the parent.
        /// </summary>
        /// <param name="cmesh"></param>
        /// <param name="cmeshCell"></param>
        public void AddFacesFromConceptualMesh(ConceptualMesh cmesh, int cmeshCell)
        {
            // Builds a closed ring of nodes and faces around one conceptual cell. Each arc's
            // constraint is found or added. The first point of each arc becomes a FIXED node, and
            // its interior points become nodes on the arc's constraint. Each arc's last point is
            // skipped because it is the next arc's first point. New nodes are added on every call
            // and nothing is shared with existing nodes.
            var lastConstraint = -99;
            List<int> cellNodes = new List<int>();
            foreach (var he in cmesh.CellFaces[cmeshCell])
            {
                // Reuses a constraint already registered for this arc, so a second cell sharing
                // the arc does not add a duplicate.
                int constraint = constraints.FindOrAdd(cmesh.FaceSmoothLine[he.fIdx], he.fIdx);

                var line = cmesh.FaceNodeString[he.fIdx];
                var smoothLine = cmesh.FaceSmoothLine[he.fIdx];
                // Arcs used backwards by the cell are cloned before reversal, so the conceptual
                // line is left unchanged.
                if (he.orient == 1)
                {
                    line = line.Clone();
                    line.Reverse();
                }
                // Stops before the last point, which the next arc supplies as its FIXED start.
                for (int i = 0; i < line.Count - 1; i++)
                {
                    int newNode = AddNode(line.Points[i]);
                    //First point we need to lock with constraint
                    if (i > 0)
                    {
                        // The point is projected onto the arc's curved line, because the node
                        // string and the curved line can differ.
                        NodeConstraints[newNode] = (ConstraintState)constraint;
                        NodePointOnConstraint[newNode] = smoothLine.NearestPointOnPolyline(line.Points[i]);
                    }
                    else
                    {
                        NodeConstraints[newNode] = ConstraintState.FIXED;
                    }
                    //Add a face bringing it to the prior node
                    if (cellNodes.Count > 0)
                    {
                        var newEdge = AddFace(cellNodes[cellNodes.Count - 1], newNode);
                        // lastConstraint is still the previous arc's level when a new arc starts.
                        // The face joining the previous arc's last interior node to this arc's
                        // first node lies on the previous arc, so it takes that level. Within an
                        // arc the level is the current one.
                        FaceConstraints[newEdge] = (ConstraintState)lastConstraint;
                    }
                    cellNodes.Add(newNode);
                    lastConstraint = constraint;
                }
            }
            //Connect first origNode, last origNode
            var lastEdge = AddFace(cellNodes[cellNodes.Count - 1], cellNodes[0]);
            // The closing face lies on the last arc, so it takes that arc's constraint.
            FaceConstraints[lastEdge] = (ConstraintState)lastConstraint;
        }

        //Update moved 1-D cells in concpetual mesh to be in the same position as sliding mesh
        public void UpdateConceptualMesh(ConceptualMesh cmesh)
        {
            // Copies moved constrained node positions back into the conceptual mesh. From each
            // FIXED node, constrained runs are followed to the next FIXED node. The node points
            // found replace the node string of the run's conceptual arc. Runs of only two nodes
            // are skipped, so the conceptual line keeps its shape there.
            double tol = 1.0E-6;
            var visitedFaces = new HashSet<int>();
            //Arcs / Junctions are not clipped dn so might have different number of points
            foreach (var nIdx in NodeIterator())
            {
                // Runs start only at FIXED nodes, which are where arcs begin and end.
                if (NodeConstraints[nIdx] != ConstraintState.FIXED) continue;
                foreach (var he in NodeToHalfEdges(nIdx))
                {
                    var cLevel = FaceConstraints[he.fIdx];
                    // TraverseArc marks every face it walks, so a run found from one end is not
                    // traced again from the other.
                    if (cLevel < 0 || visitedFaces.Contains(he.fIdx)) continue;
                    //Find all subLine
                    var subline = TraverseArc(he, visitedFaces);
                    if (subline.Count == 2)
                    {
                        continue;
                    }
                    var constraintNum = (int)cLevel;

                    // The new line is built from current node positions, so the conceptual arc can
                    // gain or lose points compared with before.
                    var newPolyline = new Polyline(subline.Select(nIdx => NodePoints[nIdx]));

                    var constraintArcIdx = constraints[constraintNum].arcIdx;
                    var oldPolyline = cmesh.FaceNodeString[constraintArcIdx];
                    // When the ends do not line up, the run may have been traced backwards. If
                    // both ends match swapped within the tolerance, it is reversed. For example,
                    // an old line P→Q found as Q→P is flipped to P→Q. Any other mismatch is
                    // written as it is.
                    if (newPolyline.First().DistanceTo(oldPolyline.First()) >= tol || newPolyline.Last().DistanceTo(oldPolyline.Last()) >= tol)
                    {
                        if (newPolyline.Last().DistanceTo(oldPolyline.First()) < tol)
                        {
                            if (newPolyline.First().DistanceTo(oldPolyline.Last()) < tol)
                            {
                                newPolyline.Reverse();
                            }
                        }
                    }
                    cmesh.FaceNodeString[constraintArcIdx] = newPolyline;
                }

            }
        }

        /// <summary>
        /// Deletes faces with no cell on either side. Constrained faces are deleted only when
        /// asked.
        /// </summary>
        public virtual void DeleteNakedFaces(bool deleteConstrained)
        {
            foreach (var fIdx in FaceIterator())
            {
                if (!deleteConstrained && FaceConstraints[fIdx] >= 0)
                {
                    continue;
                }
                if (FaceCells[fIdx][0] >= 0 || FaceCells[fIdx][1] >= 0)
                {
                    continue;
                }
                DeleteFace(fIdx);
            }
        }

        /// <summary>
        /// Yields live faces with a negative level, which covers both FREE and FIXED faces.
        /// </summary>
        public IEnumerable<int> UnconstrainedFaces()
        {
            for (int fIdx = 0; fIdx < FaceDeleted.Count; fIdx++)
            {
                if (FaceDeleted[fIdx])
                {
                    continue;
                }
                if (FaceConstraints[fIdx] >= 0)
                {
                    continue;
                }
                yield return fIdx;
            }
        }

        /// <summary>
        /// Walks from the back node of a half-edge along constrained faces. It collects node ids
        /// until it reaches a FIXED node or returns to the start node (a closed loop). Every face
        /// walked is added to visitedFaces. The loop is capped at NodeCount steps.
        /// </summary>
        protected List<int> TraverseArc(HalfEdge he, HashSet<int> visitedFaces)
        {
            // The start node is the first entry, so a run between two FIXED nodes lists both ends.
            var startIdx = HalfEdgeNodeBack(he);

            var toReturn = new List<int> { startIdx };
            var constraintLevel = (int)FaceConstraints[he.fIdx];
            for (int i = 0; i < NodeCount; i++)
            {
                var endIdx = HalfEdgeNodeForward(he);
                toReturn.Add(endIdx);
                visitedFaces.Add(he.fIdx);
                // Stops on reaching an arc end point or on closing a loop.
                if (NodeConstraints[endIdx] == ConstraintState.FIXED || endIdx == startIdx)
                {
                    break;
                }
                //Find next in series
                int allowedEdge = he.fIdx;
                // At each node the next face is the first constrained one other than the face just
                // used.
                he = HalfEdge.NullHalfEdge;
                foreach (var innerHe in NodeToHalfEdges(endIdx))
                {
                    if (innerHe.fIdx == allowedEdge)
                    {
                        continue;
                    }
                    if (FaceConstraints[innerHe.fIdx] < 0)
                    {
                        continue;
                    }
                    he = innerHe;
                    break;
                }
            }
            return toReturn;
        }

        /// <summary>
        /// Flips the diagonal shared by two triangles, with extra rules: constrained faces,
        /// boundary faces and faces not between two triangles are refused. The flip must also keep
        /// both new triangles strictly counterclockwise. On success the cached geometry is cleared,
        /// because the new diagonal is a fresh straight edge.
        /// </summary>
        public override bool FlipFace(int fIdx)
        {
            if (FaceConstraints[fIdx] >= 0)
            {
                return false;
            }
            var curCells = FaceCells[fIdx];
            if (curCells.A < 0 || curCells.B < 0) //naked edge, no good
            {
                return false;
            }
            if (CellNumSides(curCells.A) != 3 || CellNumSides(curCells.B) != 3)
            {
                return false;
            }
            //Check convexity of the 4 nodes, to make sure flip is valid
            // Assumes 1st half-edge to be be cell A and 2nd half-edge to be in cell B
            HalfEdge he1 = new HalfEdge(fIdx, 0);
            // n1 and n2 are the current diagonal's ends. n3 and nf are the far corners of the two
            // triangles, and they become the new diagonal.
            var n1 = HalfEdgeNodeBack(he1); //n1...
            var n2 = HalfEdgeNodeForward(he1); // n1 -> n2
            var n3 = HalfEdgeNodeForward(HalfEdgeNextByCell(he1)); //n1 -> n2 -> n3
            var nf = HalfEdgeNodeForward(HalfEdgeNextByCell(HalfEdgeFlip(he1))); //n1 -> n2 : n3 -> nf

            //Check n2,n1,n3 CCW, and n2,n1,(nf) CCW
            if (NativePredicates.CounterClockwise(NodePoints[n1], NodePoints[nf], NodePoints[n3]) <= 0)
            {
                // Zero or negative orientation means the four points are not strictly convex
                // around the new diagonal, so the flipped triangle would be flat or inverted.
                return false;
            }
            if (NativePredicates.CounterClockwise(NodePoints[n3], NodePoints[nf], NodePoints[n2]) <= 0)
            {
                return false;
            }

            // Geometry is cleared only if the base flip actually happened.
            if (!base.FlipFace(fIdx))
            {
                return false;
            }

            FaceSmoothLine[fIdx] = null;
            return true;
        }

        /// <summary>
        /// Generate multipoint geometry for each constrained edge in the mesh
        /// </summary>
        public void SetMultipointFaces(float multipointPrecision = 0)
        {
            // Recomputes geometry for every live face without conflict checks. With the default
            // precision 0, unconstrained faces come out straight, because interior curves need a
            // positive value. Constrained faces always get their constraint subsection.
            foreach (var fIdx in FaceIterator())
            {
                FaceSmoothLine[fIdx] = ComputeSubFaceGeometry(fIdx, true, multipointPrecision);
            }
        }

        /// <summary>
        /// Return smooth geometry of a mesh face from cached memory
        /// </summary>
        /// <param name="fIdx"></param>
        /// <returns></returns>
        public Polyline GetFaceSmoothGeometry(int fIdx)
        {
            var pline = FaceSmoothLine[fIdx];
            // A null cache means the face is straight.
            return pline ?? FaceSimpleGeometry(fIdx);
        }

        /// <summary>
        /// Return smooth polygon from the cached face geometry
        /// </summary>
        /// <param name="cIdx"></param>
        /// <returns></returns>
        public Polygon CellSmoothPolygon(int cIdx)
        {
            // The polygon uses curved face geometry where cached and straight segments elsewhere.
            return CellGenericPolygon(cIdx, fIdx => FaceSmoothLine[fIdx] ?? FaceSimpleGeometry(fIdx));
        }

        public Polyline ComputeValidSubFaceGeometry(int fIdx, bool constrained = true, float interior = 1)
        {
            var result = ComputeSubFaceGeometry(fIdx, constrained, interior);
            // Only curved results are checked. If one conflicts with any neighbouring face
            // geometry, the face falls back to straight.
            if (result.PointCount > 2 && !CheckSubfaceGeometry(fIdx, result))
            {
                return FaceSimpleGeometry(fIdx);
            }
            return result;
        }

        /// <summary>
        /// Computes the subface without checking if the result is legal
        /// If "constrained" is false, we are going to cut a bunch of corners
        /// </summary>
        /// <param name="fIdx"></param>
        /// <returns></returns>
        public Polyline ComputeSubFaceGeometry(int fIdx, bool constrained = true, float interior = 1.0f)
        {
            // Builds geometry for a face without checking conflicts. A constrained face gets its
            // subsection of the constraint polyline. Otherwise, if interior is positive and a
            // reversible transform is set, the face becomes a curve that is straight in
            // untransformed space. Values of interior below 1 then simplify that curve. In all
            // other cases the face is straight.
            Polyline toReturn;
            if (constrained && FaceConstraints[fIdx] >= 0)
            {
                toReturn = ComputeConstrainedSubFaceGeometry(fIdx);
            }
            else if (interior > 0 && transform?.IsReversible == true)
            {
                toReturn = ComputeInteriorSubFaceGeometry(fIdx);
                if (interior < 1.0)
                {
                    Duple<int> neighborCells = FaceCells[fIdx];
                    int areaCount = 0;
                    double totalArea = 0;
                    foreach (var nci in neighborCells)
                    {
                        if (nci < 0) continue;
                        totalArea += CellSimpleArea(nci);
                        ++areaCount;
                    }
                    double reductionSize;
                    if (areaCount > 0)
                    {
                        // The simplification tolerance scales with the typical neighbouring cell
                        // size. With interior 0.5 and adjacent cells of area 100 and 300, the mean
                        // is 200, its square root about 14.1, and the tolerance about 7.07.
                        reductionSize = (1.0 - interior) * Math.Sqrt(totalArea / areaCount);
                    }
                    else
                    {
                        // With no adjacent cells, the face's own length sets the scale instead.
                        reductionSize = (1.0 - interior) * toReturn.Length;
                    }
                    toReturn = new Polyline(toReturn.DouglasPeuckerReduction(reductionSize));
                }
            }
            else
            {
                toReturn = FaceSimpleGeometry(fIdx);
            }
            return toReturn;
        }

        /// <summary>
        /// Returns false when a candidate curve for a face conflicts with nearby face geometry. On
        /// a side with a cell, every other face of that cell is compared. On a side with no cell,
        /// the faces just before and after around the node are compared instead.
        /// </summary>
        public bool CheckSubfaceGeometry(int fIdx, Polyline result)
        {
            //Has to check all of the cells it and all of it's partners are in
            for (int i = 0; i < 2; i++)
            {
                var cell = FaceCells[fIdx][i];
                if (cell >= 0)
                {
                    //Check interior cell
                    foreach (var face in CellFaces[cell])
                    {
                        if (face.fIdx == fIdx) continue;
                        //Compare ploylines directly rather than canon
                        if (RepairMultipointConflicts.PolylinesConflict(result, GetFaceSmoothGeometry(face.fIdx)))
                        {
                            return false;
                        }
                    }
                }
                else
                {
                    // With no cell on this side, the neighbours come from stepping around the node
                    // from this half-edge.
                    HalfEdge spot = new HalfEdge(fIdx, (byte)i);
                    var ccwEdge = HalfEdgeNextByNode(spot).fIdx;
                    if (RepairMultipointConflicts.PolylinesConflict(result, GetFaceSmoothGeometry(ccwEdge)))
                    {
                        return false;
                    }
                    ccwEdge = HalfEdgePrevByNode(spot).fIdx;
                    if (RepairMultipointConflicts.PolylinesConflict(result, GetFaceSmoothGeometry(ccwEdge)))
                    {
                        return false;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Supply an exterior face, and get a list of interior crossings
        /// </summary>
        /// <param name="fIdx"></param>
        /// <returns></returns>
        public List<Crossing> GetArcCrossings(int fIdx, Polyline smooth = null)
        {
            // Traces a polyline between the two ends of a face through the mesh and returns, in
            // order, the faces it crosses. It runs as a state machine. At a node (curNode ≥ 0) it
            // picks the fan sector holding the next polyline point. Inside a cell (newCell ≥ 0) it
            // finds the exit face. Outside the mesh (newCell == int.MaxValue) it crosses back
            // through the boundary near the face. Along an edge (curEdge set) it follows a
            // collinear stretch.
            List<Crossing> visits = new List<Crossing>();
            // While this is false, fan directions always use the straight far node, even for
            // curved faces.
            bool checkMultiAgainstMulti = false;

            Point HalfEdgeNextPoint(HalfEdge he)
            {
                var pline = FaceSmoothLine[he.fIdx];
                if (!checkMultiAgainstMulti || pline == null)
                    return NodePoints[HalfEdgeNodeForward(he)];
                // With curved geometry, the direction uses the curve's first point away from this
                // node.
                return he.orient == 0 ? pline[1] : pline[^2];
            }
            Point p;

            HalfEdge curEdge;
            PointOnPolyline pstart;
            PointOnPolyline pstop;
            int startNode = FaceNodes[fIdx].A;
            int stopNode = FaceNodes[fIdx].B;
            if (smooth == null)
            {
                //First, find the two end nodes of the constraint
                var cLevel = (int)FaceConstraints[fIdx];
                // By default the path is the face's own constraint polyline, between the positions
                // of the two face ends on it.
                smooth = constraints[cLevel].polyline;
                GetPairNodePointOnConstraint(FaceNodes[fIdx], cLevel, out var pops);
                pstart = pops[0];
                pstop = pops[1];
                // Swaps the ends so the trace moves forward along the polyline, and swaps the
                // start and stop nodes with them.
                if (pstart.SegmentIndex + pstart.Fraction > pstop.SegmentIndex + pstop.Fraction)
                {
                    var temp = pstart;
                    pstart = pstop;
                    pstop = temp;
                    startNode = FaceNodes[fIdx].B;
                    stopNode = FaceNodes[fIdx].A;
                }
            }
            else
            {
                // A supplied polyline is traced from its first point to its last.
                pstart = smooth.FirstPointOnPolyline();
                pstop = smooth.LastPointOnPolyline();
            }

            // A start at the very end of its segment counts as the next segment, and a stop at the
            // very start of its segment counts as the previous one. When both resolve to the same
            // segment, no crossings are returned.
            int startSeg = pstart.SegmentIndex + (pstart.Fraction >= 1.0 ? 1 : 0);
            int endSeg = pstop.SegmentIndex - (pstop.Fraction == 0 ? 1 : 0);

            //A couple nodes to a node, avoid edge case of "overlapping" at the end
            if (startSeg == endSeg)
            {
                return visits;
            }

            // Tracing begins at the face's start node.
            int curNode = startNode; // Node we are currently trying to go to
            int newCell = -1;
            curEdge = HalfEdge.NullHalfEdge; // Best half-edge to move from at the current time
            // Each step either crosses a face or advances a polyline segment, so this bound caps
            // the loop even if the geometry never converges.
            int safetyc = FaceCount + smooth.SegmentCount; //maximum number of half edges in this
            for (int c_i = 0; c_i < safetyc; c_i++)
            {
                // The polyline vertex after the current position. The cast adds 1 only when
                // Fraction is exactly 1.0: segment 2 at 0.3 targets vertex 3, while segment 2 at
                // 1.0 targets vertex 4.
                int segIdx = pstart.SegmentIndex + (int)pstart.Fraction + 1;
                p = smooth.Points[segIdx];
                if (curNode >= 0)//Working on node to node
                {
                    //Nice on-node transform
                    var fiter = NodeToSortedHalfEdges(curNode);
                    // left and right are the orientations of the target point against the two
                    // edges bounding the current sector. Each right value becomes the next
                    // sector's left.
                    double left = 0;
                    double right = 0;
                    newCell = -1;
                    //Check all faces loops from this node
                    for (int fIdInNode = 0; fIdInNode < fiter.Count; fIdInNode++)
                    {
                        HalfEdge curEdge1 = fiter[fIdInNode];
                        HalfEdge curEdge2 = fiter[(fIdInNode + 1) % fiter.Count];
                        var np1 = HalfEdgeNextPoint(curEdge1);
                        var np2 = HalfEdgeNextPoint(curEdge2);
                        // Sign of the sector's opening. A negative value marks a reflex sector,
                        // which needs an or test instead of an and test.
                        var cs1 = NativePredicates.CounterClockwise(pstart.Point, np1, np2);

                        if (fIdInNode == 0)
                        {
                            left = NativePredicates.CounterClockwise(pstart.Point, np1, p);
                        }
                        else
                        {
                            left = right;
                        }
                        right = NativePredicates.CounterClockwise(pstart.Point, np2, p);

                        //If target is in this "loop"
                        if (cs1 >= 0 ? (left >= 0 && right < 0) : (left >= 0 || right < 0))
                        {
                            // If the target lies exactly along the sector's first edge and ahead
                            // of the node, the trace follows that edge instead of entering a cell.
                            if (left == 0)
                            {
                                if ((p - pstart.Point).Dot(np1 - pstart.Point) > 0)
                                {
                                    curEdge = curEdge1;
                                    curNode = -1;
                                    break;
                                }
                            }
                            newCell = HalfEdgeToCell(curEdge1);
                            // The sector lies outside the mesh, which is marked with int.MaxValue
                            // rather than a negative value so it stays distinct from "no cell
                            // chosen yet" (-1).
                            if (newCell < 0) newCell = int.MaxValue;
                            curNode = -1;
                            break;
                        }
                        // The target is collinear with both bounding edges. The dot product picks
                        // the edge that points toward it.
                        if (left == 0 && right == 0)
                        {
                            //Check dot product
                            var aror = p - pstart.Point;
                            var a1 = aror.Dot(np1 - pstart.Point);
                            var a2 = aror.Dot(np2 - pstart.Point);
                            if (a1 > 0)
                            {
                                curEdge = curEdge1;
                                curNode = -1;
                                break;
                            }
                        }
                    }
                }
                else if (newCell == int.MaxValue)
                {

                    //Use last crossing to determine correct face
                    HalfEdge prevMove = new HalfEdge(fIdx, 0);
                    // Uses the side of the original face that has no cell, which is the outer
                    // side.
                    if (HalfEdgeToCell(prevMove) >= 0)
                    {
                        prevMove = HalfEdgeFlip(prevMove);
                    }
                    // A four-node chain along the boundary around the face, one edge back, the
                    // face itself and one edge ahead, tested for where the trace re-enters.
                    var contains = new List<int> { HalfEdgeNodeBack(HalfEdgePrev(prevMove)), HalfEdgeNodeBack(prevMove), HalfEdgeNodeForward(prevMove), HalfEdgeNodeForward(HalfEdgeNext(prevMove)) };
                    var didIntersectMulti = NextCrossingOfFaces(smooth, pstart, pstop, contains, out var xNext, out int hitNode, 1.0E-6, 1.0E-4);
                    if (!didIntersectMulti)
                    {
                        // If the polyline ends on one of the face's own nodes, the trace is
                        // complete. Ending anywhere else throws.
                        if (FaceNodes[fIdx].A == hitNode || FaceNodes[fIdx].B == hitNode)
                        {

                            break;
                        }
                        else
                        {
                            throw new DynamicMeshException($"Multipoint geometry ends at wrong mesh node near {pstop.Point.X},{pstop.Point.Y}");
                        }
                    }
                    visits.Add(xNext);
                    // After re-entering, the trace continues in the cell across the crossed
                    // boundary edge.
                    newCell = HalfEdgeToOppositeCell(xNext.halfEdge);
                    pstart = xNext.pop;
                    continue;
                }
                else if (newCell >= 0)//Currently in a face, at the edge, as long as it's a possible move
                {
                    // No exit from the current cell before the stop point means the trace has
                    // ended inside it.
                    if (!NextFaceCrossing(smooth, pstart, pstop, newCell, out var nextPoint, 1.0E-6))
                    {
                        break;
                    }
                    // Leaving through a boundary face puts the trace outside, which is marked with
                    // int.MaxValue.
                    newCell = HalfEdgeToOppositeCell(nextPoint.halfEdge);
                    if (newCell < 0)
                    {
                        newCell = int.MaxValue;
                    }
                    //Traverse to the next cell
                    pstart = nextPoint.pop;
                    // The crossing point becomes the new start, so the next search begins from it.
                    visits.Add(nextPoint);
                    continue;
                }
                else if (!curEdge.IsNull())
                {
                    //Approaching the edge at a node
                    var nextPt = HalfEdgeNodeForward(curEdge);
                    // The node at the end of the edge being followed.
                    var targPoint = NodePoints[nextPt];
                    var ds1 = pstart.Point.DistanceSquaredTo(targPoint);
                    var ds2 = pstart.Point.DistanceSquaredTo(p);
                    // If the node comes no later than the next polyline vertex, the trace jumps to
                    // the node.
                    if (ds1 <= ds2)
                    {
                        // Reaching a node of the original face along that same face means the
                        // trace is complete.
                        if (curEdge.fIdx == fIdx)
                        {
                            break;
                        }
                        // The trace now sits on the node.
                        pstart.Point = targPoint;
                        // When the node and the vertex coincide, the position moves to the start
                        // of the next polyline segment. Otherwise the fraction grows by the
                        // distance covered divided by the segment length.
                        if (ds1 == ds2)
                        {
                            pstart.Fraction = 0.0;
                            ++pstart.SegmentIndex;
                        }
                        else
                        {
                            pstart.Fraction += Math.Sqrt(ds1) / smooth.Segments[pstart.SegmentIndex].Length;
                        }
                        // Records passing through the node. faceFraction is 1 − orient, the node's
                        // place along the face: 1 for B when orient is 0, and 0 for A when orient
                        // is 1.
                        var newCross = new Crossing()
                        {
                            crossingType = CrossingType.COLLINEAR,
                            halfEdge = curEdge,
                            faceFraction = 1 - curEdge.orient,
                            pop = pstart
                        };
                        visits.Add(newCross);
                        curNode = nextPt;
                        curEdge = HalfEdge.NullHalfEdge;
                        continue;
                    }

                    // The polyline has no more vertices but the edge continues, so the geometry
                    // stops in mid-face.
                    if (segIdx + 1 >= smooth.PointCount)
                    {
                        throw new DynamicMeshException($"Smooth geometry ended in middle of face at {p.X},{p.Y}");
                    }
                    //Move to the next
                    var nextP = smooth.Points[segIdx + 1];
                    // Checks whether the polyline turns off the edge at this vertex, and to which
                    // side.
                    var inDir = NativePredicates.CounterClockwise(pstart.Point, targPoint, nextP);
                    ++pstart.SegmentIndex;
                    pstart.Fraction = 0.0;
                    pstart.Point = p;
                    if (inDir != 0)
                    {
                        // The crossing sits at the ratio of distances from the current position to
                        // the vertex and to the node. For example, distances 2 and 4 give 0.5.
                        // This is flipped for orient 1 so it is measured from node A.
                        double curDist = Math.Sqrt(ds2 / ds1);
                        if (curEdge.orient == 1)
                        {
                            curDist = 1.0 - curDist;
                        }
                        var newCross = new Crossing()
                        {
                            crossingType = CrossingType.COLLINEAR,
                            halfEdge = curEdge,
                            faceFraction = curDist,
                            pop = pstart
                        };
                        visits.Add(newCross);
                        // Turning left enters the half-edge's own cell, and turning right enters
                        // the cell across it.
                        if (inDir > 0)
                        {
                            newCell = HalfEdgeToCell(curEdge);
                        }
                        else
                        {
                            newCell = HalfEdgeToOppositeCell(curEdge);
                        }
                        if (newCell < 0)
                        {
                            newCell = int.MaxValue;
                        }
                        curEdge = HalfEdge.NullHalfEdge;
                    }

                    continue;
                }
                else
                {
                    // None of the states applies, so the trace cannot continue.
                    throw new DynamicMeshException("Polyline traversal failed");
                }
            }
            return visits;
        }

        private Polyline ComputeConstrainedSubFaceGeometry(int fIdx)
        {
            var curNodes = FaceNodes[fIdx];
            var cLevel = (int)FaceConstraints[fIdx];
            var constraint = constraints[cLevel];
            // Both face ends are placed on the constraint, and a FIXED end is projected onto it.
            GetPairNodePointOnConstraint(FaceNodes[fIdx], cLevel, out var pops);
            Polyline pline;
            for (int i = 0; i < 2; i++)
            {
                // A position at fraction 1.0 of a segment that is not the last is moved to
                // fraction 0 of the next segment. On a 6-point polyline, segment 3 at 1.0 becomes
                // segment 4 at 0.
                if (pops[i].Fraction == 1.0 && pops[i].SegmentIndex < constraint.polyline.PointCount - 2)
                {
                    var pointcp = pops[i];
                    pointcp.Fraction = 0;
                    ++pointcp.SegmentIndex;
                    pops[i] = pointcp;
                }
            }

            // The subsection is taken from the lower to the higher position along the polyline,
            // then reversed if the face runs the other way.
            if (pops[0].SegmentIndex + pops[0].Fraction < pops[1].SegmentIndex + pops[1].Fraction)
            {
                pline = constraint.polyline.Subsection(pops[0], pops[1]);
            }
            else
            {
                pline = constraint.polyline.Subsection(pops[1], pops[0]);
                pline.Reverse();
            }
            //Fix ends to be exactly node "P"
            pline[0] = NodePoints[curNodes[0]];
            // Both ends are set to the exact node points, so the curve meets its nodes even where
            // a projection was slightly off.
            pline[^1] = NodePoints[curNodes[1]];
            return pline;
        }

        /// <summary>
        /// Builds a 10-point curve for an unconstrained face. The end points are mapped through the
        /// reverse transform, 8 evenly spaced points are taken on the straight line between them
        /// there (fractions 1/9 to 8/9), and those points are mapped forward. The original node
        /// points are kept as the exact ends.
        /// </summary>
        private Polyline ComputeInteriorSubFaceGeometry(int fIdx)
        {
            Point[] rawPoints = { NodePoints[FaceNodes[fIdx].A], NodePoints[FaceNodes[fIdx].B] };
            Point[] transPoints = transform.ReverseTransform(rawPoints).ToArray();
            var toReturn = new Polyline();
            toReturn.Add(rawPoints[0]);
            var multPointCount = 10;
            for (var i = 1; i < multPointCount - 1; i++)
            {
                var fraction = i / (double)(multPointCount - 1);

                // The interpolation runs in reverse-transformed space, so the face is straight
                // there and curved in mesh space.
                var p = (1 - fraction) * transPoints[0] + fraction * transPoints[1];
                var p2 = transform.Transform(p);
                toReturn.Add(p2);
            }
            toReturn.Add(rawPoints[1]);
            return toReturn;
        }

        public void ClipToBoundary(ConceptualMesh cmesh, int regionIdx, ClipMode clipMode, bool useSmoothBoundary = true, bool includeExterior = true, bool includeBreaklines = true)
        {
            // The cell index is built once and shared by every ring traced.
            var cellIndex = CellIndex();
            if (clipMode == ClipMode.CutCells)
            {
                ClipToBoundaryFlush(cmesh, regionIdx, useSmoothBoundary, includeExterior, includeBreaklines, cellIndex);
            }
            else
            {
                // Ragged clipping from here always keeps constrained faces left without cells, and
                // RaggedWithScale follows the same path as RaggedCells.
                var clipConstrained = false;
                ClipToBoundaryRagged(cmesh, regionIdx, useSmoothBoundary, includeExterior, includeBreaklines, clipConstrained, cellIndex);
            }
        }

        /// <summary>
        /// Cuts cells exactly along the region's rings. Faces are split where each ring crosses
        /// them and cells are split between those points. Cells on the removed side are deleted
        /// with a flood fill that stops at the cut faces. Breaklines are not supported, so
        /// includeBreaklines must be false.
        /// </summary>
        public void ClipToBoundaryFlush(ConceptualMesh cmesh, int regionIdx, bool useSmoothBoundary, bool includeExterior, bool includeBreaklines, SpatialIndex<int> cellIndex)
        {
            if (includeBreaklines)
            {
                throw new Exception("Flush cut doesn't support breaklines");
            }
            ComplexPolygon cutPoly;
            // The cut follows either the region's curved boundary or its node-string boundary.
            if (useSmoothBoundary)
            {
                cutPoly = cmesh.CellSmoothComplexPolygon(regionIdx);
            }
            else
            {
                cutPoly = cmesh.CellNodeComplexPolygon(regionIdx);
            }
            HashSet<int> removedEdges = new HashSet<int>();
            List<int> removedCells = new List<int>();
            for (int i = 0; i < cutPoly.RingCount; i++)
            {
                // Ring 0 is the outer boundary, and it is skipped when exterior clipping is off.
                if (i == 0 && !includeExterior)
                {
                    continue;
                }
                Polygon ring = cutPoly.Rings[i];
                // Each ring is cut into the mesh, and the half-edges returned mark the cells to
                // remove.
                var fList = SliceByRingFlush(ring, true, cellIndex);
                foreach (var he in fList)
                {
                    removedCells.Add(HalfEdgeToCell(he));
                    removedEdges.Add(he.fIdx);
                }
            }
            // Grows the list while iterating: cells across faces that are not cut faces are
            // appended, so deletion spreads outward until it meets the cut.
            for (int i = 0; i < removedCells.Count; i++)
            {
                int cIdx = removedCells[i];
                if (CellDeleted[cIdx])
                {
                    continue;
                }
                foreach (var he in CellFaces[cIdx])
                {
                    if (!removedEdges.Contains(he.fIdx))
                    {
                        var other = HalfEdgeToOppositeCell(he);
                        if (other >= 0 && !CellDeleted[other])
                        {
                            removedCells.Add(other);
                        }
                        continue;
                    }
                }
                // The cell is removed after its neighbours are queued.
                DeleteCell(cIdx);
            }
            // Unconstrained faces and nodes left without cells are removed. Constrained faces are
            // kept even when no cell remains beside them.
            DeleteNakedFaces(false);
            DeleteNakedNodes();
        }

        /// <summary>
        /// Clips without splitting anything. Every face a line crosses is deleted along with what
        /// depends on it, and whole cells on the cut side are deleted. The side is chosen by a
        /// signed balance on the ends of crossed faces. For open lines with deleteLeftOfLines,
        /// boundary faces between the line's two end nodes are also deleted. The first cell each
        /// line crosses is deleted as well.
        /// </summary>
        public void ClipToPolylinesRagged(IEnumerable<Polyline> lines, bool deleteLeftOfLines, bool clipConstrained, SpatialIndex<int> cellIndex)
        {
            var rawFacesToDelete = new List<int>();
            var rawCellsToDelete = new List<int>();

            // Per-node tally. A negative total marks a node on the side to delete.
            var nodeBalances = new Dictionary<int, double>();
            foreach (var pline in lines)
            {
                int crossedCells;
                // Closed rings always feed the balance.
                if (pline is Polygon)
                {
                    SliceByRingRagged(pline, true, nodeBalances, rawFacesToDelete, out crossedCells, cellIndex);
                }
                else
                {
                    // Open lines feed the balance only when deleting to their left. Otherwise they
                    // just delete the faces they cross.
                    SliceByRingRagged(pline, false, deleteLeftOfLines ? nodeBalances : null, rawFacesToDelete, out crossedCells, cellIndex);
                    if (deleteLeftOfLines)
                    {
                        // The line's ends are matched to the nearest mesh nodes, and both must lie
                        // on the boundary.
                        int beg = FindNearestNodeByContainingCell(pline.First(), cellIndex);
                        int end = FindNearestNodeByContainingCell(pline.Last(), cellIndex);
                        HalfEdge he = NodeToBoundaryHalfEdge(beg);
                        HalfEdge end_he = NodeToBoundaryHalfEdge(end);
                        if (!he.IsNull() && !end_he.IsNull())
                        {
                            // Walks the boundary node by node from the start node to the end node,
                            // deleting each face passed. It is capped at FaceCount steps.
                            for (int i = FaceCount; i > 0; i--)
                            {
                                if (he == end_he)
                                {
                                    break;
                                }
                                rawFacesToDelete.Add(he.fIdx);
                                he = HalfEdgeNextByNode(he);
                            }
                        }
                        else
                        {
                            throw new DynamicMeshException("Expected cut line to start/end on boundary");
                        }
                    }
                }
                if (crossedCells >= 0)
                {
                    rawCellsToDelete.Add(crossedCells);
                }
            }

            // Shared across cascades so faces already handled by an earlier cascade are tracked.
            var removedEdges = new HashSet<HalfEdge>();
            foreach (var fIdx in rawFacesToDelete)
            {
                // A face can be listed more than once when several lines cross it.
                if (FaceDeleted[fIdx])
                {
                    //Edge case: Multiple cut lines cut on the same edge
                    continue;
                }
                DeleteFaceCascade(fIdx, removedEdges);
            }
            //Construct connnected nodes adjacent to a cell deleted at the last stage
            var absorbNodes = new List<int>();
            // Cells around every node with a negative balance seed the deletion.
            foreach(var (absNode, balance) in nodeBalances)
            {
                if (balance >= 0)
                    continue;
                absorbNodes.AddRange(NodeToCells(absNode));
            }
            //Delete the 0-sink node cells
            for (int i = 0; i < absorbNodes.Count; i++)
            {
                // Another grow-while-iterating flood fill. Crossed faces are already deleted, so
                // the spread stops at the cut.
                var c = absorbNodes[i];
                if (CellDeleted[c])
                    continue;
                foreach (var fIdx in CellFaces[c])
                {
                    var nc = HalfEdgeToOppositeCell(fIdx);
                    if (nc >= 0 && !CellDeleted[nc])
                    {
                        absorbNodes.Add(nc);
                    }
                }
                DeleteCell(c);
            }

            // The first crossed cell of each line is deleted even if the balance did not reach it.
            foreach (var c in rawCellsToDelete)
            {
                if (CellDeleted[c])
                {
                    continue;
                }
                DeleteCell(c);
            }
            // Faces left without cells are removed, and constrained ones only if clipConstrained
            // is set.
            DeleteNakedFaces(clipConstrained);
            DeleteNakedNodes();
        }
        /// <summary>
        /// Gathers the region's rings (the exterior one optional) and, optionally, its breaklines,
        /// using curved or node-string geometry. They go to ClipToPolylinesRagged with
        /// deleteLeftOfLines false. Breaklines are open, so they only delete the faces they cross
        /// and do not feed the balance.
        /// </summary>
        public void ClipToBoundaryRagged(ConceptualMesh cmesh, int regionIdx, bool useSmoothBoundary, bool includeExterior, bool includeBreaklines, bool clipConstrained, SpatialIndex<int> cellIndex)
        {
            var cutPolylines = new List<Polyline>();
            ComplexPolygon cutPoly;
            if (useSmoothBoundary)
            {
                cutPoly = cmesh.CellSmoothComplexPolygon(regionIdx);
            }
            else
            {
                cutPoly = cmesh.CellNodeComplexPolygon(regionIdx);
            }
            for (int i = 0; i < cutPoly.RingCount; i++)
            {
                if (i == 0 && !includeExterior)
                {
                    continue;
                }
                Polyline ring = (Polyline)cutPoly.Rings[i];
                cutPolylines.Add(ring);
            }
            if (includeBreaklines)
            {
                var breaklines = cmesh.CellBreaklines(regionIdx);
                foreach (var edge in breaklines)
                {
                    Polyline breakline;
                    if (useSmoothBoundary)
                    {
                        breakline = cmesh.FaceSmoothLine[edge];
                    }
                    else
                    {
                        breakline = cmesh.FaceNodeString[edge];
                    }
                    cutPolylines.Add(breakline);
                }
            }
            // Rings are closed Polygon instances, so they take the balance path.
            ClipToPolylinesRagged(cutPolylines, false, clipConstrained, cellIndex);
        }

        /// <summary>
        /// Delete all cells "to the left" of the cut ring
        /// </summary>
        /// <param name="ring"></param>
        /// <param name="closed"></param>
        public void SliceByRingRagged(Polyline ring, bool closed, Dictionary<int, double> nodeBalances, List<int> facesToDelete, out int cellToDelete, SpatialIndex<int> cellIndex)
        {
            // Traces the ring through the mesh and records each face crossing.
            var visits = RingToCrossings(ring, out var crossedCells, cellIndex);

            // Reports the first cell in the crossed list, the one the trace starts in.
            if (crossedCells.Count > 0)
            {
                cellToDelete = crossedCells[0];
            }
            else
            {
                cellToDelete = -1;
            }
            // Every crossed face is queued for deletion.
            foreach (var v in visits)
            {
                facesToDelete.Add(v.halfEdge.fIdx);
                if (nodeBalances != null)
                {
                    var node1 = FaceNodes[v.halfEdge.fIdx].A;
                    var node2 = FaceNodes[v.halfEdge.fIdx].B;
                    if (!nodeBalances.TryGetValue(node1, out var nVal1))
                    {
                        nVal1 = 0;
                    }
                    if (!nodeBalances.TryGetValue(node2, out var nVal2))
                    {
                        nVal2 = 0;
                    }
                    // For a crossing at fraction f from A, a half-edge with orient 0 adds 1 − f to
                    // A and subtracts f from B; orient 1 does the opposite. With f = 0.25 and
                    // orient 0, A gets +0.75 and B −0.25, so B's side is deleted. Summed over a
                    // ring, each node's total shows which side of the ring it is on.
                    if (v.halfEdge.orient == 0)
                    {
                        nVal1 += (1 - v.faceFraction);
                        nVal2 -= v.faceFraction;
                    }
                    else
                    {
                        nVal1 -= (1 - v.faceFraction);
                        nVal2 += v.faceFraction;
                    }
                    nodeBalances[node1] = nVal1;
                    nodeBalances[node2] = nVal2;
                }
            }
        }

        /// <summary>
        /// Delete all cells "to the left" of the cut ring
        /// </summary>
        /// <param name="ring"></param>
        /// <param name="closed"></param>
        public List<HalfEdge> SliceByRingFlush(Polyline ring, bool closed, SpatialIndex<int> cellIndex)
        {
            // Flush cuts need a closed ring so the split cells form a closed cut.
            if (!closed)
            {
                throw new DynamicMeshException("Flush slice only supports closed rings");
            }

            var visits = RingToCrossings(ring, out var crossedCells, cellIndex);

            // The list of cells crossed is not used here, and the cut itself is made by
            // CutByCrossings.
            return CutByCrossings(visits);

        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="ring"></param>
        /// <param name="crossedCells">list of cells crossed along the cut ring, in order</param>
        /// <param name="cellIndex"></param>
        /// <returns></returns>
        public List<Crossing> RingToCrossings(Polyline ring, out List<int> crossedCells, SpatialIndex<int> cellIndex)
        {
            // Tracing starts in the cell containing the ring's first point.
            Point p1 = ring.Points[0];
            int curCell = FindCellContaining(p1, cellIndex);

            List<Crossing> toReturn = new List<Crossing>();
            crossedCells = new List<int>() { curCell };

            // Tracks progress along the ring, and each search resumes from the last crossing.
            var startPoP = ring.FirstPointOnPolyline();
            /////Get Ready for the fit
            int maxSafety = FaceCount + ring.SegmentCount;
            // Each step crosses one face, so faces plus segments caps the loop.
            for (int safety = 0; safety < maxSafety; safety++)
            {
                if (!NextFaceCrossing(ring, startPoP, curCell, out var crossing, 1.0E-6))
                {
                    break;
                }
                curCell = HalfEdgeToOppositeCell(crossing.halfEdge);
                // A crossing right at the ring's first point means the ring starts on a face. The
                // start cell is switched to the other side, and nothing is recorded or advanced.
                if (crossing.pop.SegmentIndex == 0 && crossing.pop.Fraction < 1.0E-6)
                {
                    crossedCells[0] = curCell;
                }
                else
                {
                    startPoP = crossing.pop;
                    toReturn.Add(crossing);
                    crossedCells.Add(curCell);
                }
            }
            return toReturn;
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="crossings"></param>
        /// <returns>faces from one cell to the next</returns>
        private List<HalfEdge> CutByCrossings(List<Crossing> crossings)
        {
            // Turns crossings into actual cuts. First each crossed face is split at its crossing
            // point, creating a new node. Then each cell between consecutive crossings on
            // different faces is split between their new nodes. The returned list gathers the
            // half-edges and entries used by the flush clip to find cells to remove. Faces
            // produced by earlier splits are tracked in flushHalfEdges.
            HashSet<int> flushHalfEdges = new HashSet<int>();
            for (int i = 0; i < crossings.Count; i++)
            {
                var he = crossings[i].halfEdge;
                // Searches from the face's first side.
                he.orient = 0;
                bool found = false;
                // A face split by an earlier crossing may no longer contain this point. The search
                // walks round the cell through faces created by previous splits until it finds the
                // piece whose segment holds the point.
                do
                {
                    var seg = FaceSegment(he.fIdx);
                    var fracAlong = seg.FractionAlong(crossings[i].pop.Point);
                    // The point projects within the segment, so this piece is the one to split.
                    if (fracAlong >= 0 && fracAlong <= 1)
                    {
                        found = true;
                        break;
                    }
                    //That wasn't it.  Check the other spot
                    he = HalfEdgeNextByCell(he);
                }
                while (flushHalfEdges.Contains(he.fIdx));
                if (!found)
                {
                    throw new DynamicMeshException("Lost face index during splits");
                }
                //Split that face up
                int newNode = SplitFace(he.fIdx, crossings[i].pop.Point, out var otherEdge);
                // The other piece from this split is recorded so later crossings on the same
                // original face can search it.
                flushHalfEdges.Add(otherEdge);
                crossings[i].newNode = newNode;
            }
            var checkStart = 0;
            //Figure out a good start point
            for (; checkStart < crossings.Count; checkStart++)
            {
                // Starts at the first crossing whose face differs from the last crossing's face,
                // so a group of crossings on one face is not split across the wrap-around.
                if (crossings[checkStart].halfEdge.fIdx != crossings.Last().halfEdge.fIdx)
                {
                    break;
                }
            }
            List<HalfEdge> neighbors = new List<HalfEdge>();
            Crossing prevXing = crossings[0];
            Crossing curXing = prevXing;
            for (int i = 0; i < crossings.Count; i++)
            {
                // The loop covers all crossings starting from checkStart, wrapping round with the
                // modulo.
                int iidx = (i + checkStart) % crossings.Count;
                int inext = (iidx + 1) % crossings.Count;
                // Consecutive crossings on the same face form one group, so the loop only moves
                // curXing forward.
                if (crossings[iidx].halfEdge.fIdx == crossings[inext].halfEdge.fIdx)
                {
                    curXing = crossings[inext];
                    continue;
                }
                //iidx corresponds to wrap-around node
                if (curXing.newNode != prevXing.newNode)
                {
                    var curVis = new List<HalfEdge>();
                    Crossing lowVis;
                    Crossing hightVis;
                    int lowRing;
                    int highRing;
                    // Within a group, the two new nodes are sorted by their position along the
                    // face.
                    if (prevXing.faceFraction < curXing.faceFraction)
                    {
                        lowVis = prevXing;
                        hightVis = curXing;
                    }
                    else
                    {
                        lowVis = curXing;
                        hightVis = prevXing;
                    }
                    lowRing = lowVis.newNode;
                    highRing = hightVis.newNode;

                    HalfEdge curHe = HalfEdge.NullHalfEdge;
                    // The node's orient-0 half-edge is the starting point. If there are several,
                    // the last one found is used.
                    foreach (var he in NodeToHalfEdges(lowRing))
                    {
                        if (he.orient == 0)
                        {
                            curHe = he;
                        }
                    }
                    // Walks round the cell from the lower new node until it reaches the higher
                    // one, collecting half-edges. The walk is capped at one more step than the
                    // number of crossings.
                    for (int k = 0; k < crossings.Count + 1; k++)
                    {
                        curVis.Add(curHe);
                        if (highRing == HalfEdgeNodeForward(curHe))
                        {
                            break;
                        }
                        curHe = HalfEdgeNextByCell(curHe);
                    }
                    // If the crossings were met high to low, the walk is reversed and its
                    // orientations flipped to match.
                    if (prevXing.faceFraction < curXing.faceFraction)
                    {
                        neighbors.AddRange(curVis);
                    }
                    else
                    {
                        //Reverse list
                        for (int k = curVis.Count - 1; k >= 0; k--)
                        {
                            var vis = curVis[k];
                            vis.orient = (byte)(1 - vis.orient);
                            neighbors.Add(vis);
                        }
                    }
                }
                // Splits the cell between this crossing's new node and the next one's.
                SplitCell(crossings[iidx].newNode, crossings[inext].newNode, out var newCell);
                // Adds an entry built from the new cell's index.
                neighbors.Add(new HalfEdge(newCell, 0));
                prevXing = crossings[inext];
                curXing = prevXing;
            }
            //Do delete afterwards to avoid clobbering old section
            return neighbors;
        }

        /// <summary>
        /// With no stop point, the search runs to the end of the polyline.
        /// </summary>
        public bool NextFaceCrossing(Polyline ring, PointOnPolyline popStart, int cell, out Crossing crossing, double tolerance = 1E-06)
        {
            return NextFaceCrossing(ring, popStart, PointOnPolyline.NullPointOnPolyline, cell, out crossing, tolerance);
        }
        //Find nearest face of the cell to a line
        public bool NextFaceCrossing(Polyline pline, PointOnPolyline popStart, PointOnPolyline popStop, int cell, out Crossing crossing, double tolerance = 1E-06)
        {
            //Deal with small graphical glitch
            if (popStop.Fraction == 0 && popStop.SegmentIndex > 0)
            {
                // A stop at the start of a segment is rewritten as the end of the previous
                // segment, so the last segment examined has non-zero length. For example, segment
                // 3 at 0 becomes segment 2 at 1.
                popStop.Fraction = 1.0;
                popStop.SegmentIndex -= 1;
            }
            crossing = new Crossing();
            int startSeg;
            // The segment bound is exclusive. Without a stop point it covers every segment, and
            // otherwise it runs through the stop's segment.
            if (popStop.IsNull())
            {
                startSeg = pline.SegmentCount;
            }
            else
            {
                startSeg = popStop.SegmentIndex + 1;
            }
            // Finds where the polyline first leaves the given cell, segment by segment from the
            // start's segment onward. Each segment is measured from its first vertex, and the
            // stop's segment is cut short at the stop point.
            for (int fIdInPolyline = popStart.SegmentIndex; fIdInPolyline < startSeg; fIdInPolyline++)
            {
                Segment hiSeg;
                var lineData = pline.Points[fIdInPolyline];
                if (!popStop.IsNull() && popStop.SegmentIndex == fIdInPolyline)
                {
                    hiSeg = new Segment(lineData, popStop.Point);
                }
                else
                {
                    hiSeg = pline.Segments[fIdInPolyline];
                }
                // Smallest parameter along the segment at which it meets a face. 1e6 means no hit
                // yet.
                double minFrac = 1.0E6;
                double minFracX = 0;
                double minFracY = 0;
                foreach (var triEdge in CellFaces[cell])
                {
                    var Point1 = NodePoints[HalfEdgeNodeBack(triEdge)];
                    var Point2 = NodePoints[HalfEdgeNodeForward(triEdge)];
                    // Faces with the segment's end strictly on their left are skipped. For a
                    // counterclockwise cell, such an end is still inside relative to that face, so
                    // this also keeps the entry face from being found again.
                    var ps = NativePredicates.CounterClockwise(Point1, Point2, hiSeg.B);
                    if (ps > 0)
                    {
                        continue;
                    }
                    // lowFrac is the position along the polyline segment and highFrac the position
                    // along the face edge. NaN means no intersection.
                    hiSeg.IntersectPointCheckNodes(new Segment(Point1, Point2), out var fracX, out var fracY, out var lowFrac, out var highFrac);
                    if (!double.IsNaN(lowFrac))
                    {
                        if (lowFrac < minFrac)
                        {
                            minFrac = lowFrac;
                            crossing.halfEdge = triEdge;
                            // Converts the position on the half-edge into a fraction from face
                            // node A.
                            crossing.faceFraction = (triEdge.orient == 0) ? highFrac : 1 - highFrac;
                            minFracX = fracX;
                            minFracY = fracY;
                        }
                    }
                }
                // A hit at or past the end of this segment (within the tolerance) means the
                // polyline is still inside the cell, so the search moves to the next segment.
                if (minFrac > 1.0 - tolerance) continue;
                //Triangle found
                crossing.pop = new PointOnPolyline(minFracX, minFracY, fIdInPolyline, minFrac);
                return true;
            }
            return false;
        }

        //Trace a polyline the across the mesh edge, edge by edge rather than face by face
        //  Use roughly same convention as NextFaceCrossing
        public bool NextCrossingOfFaces(Polyline pline, PointOnPolyline popStart, PointOnPolyline popStop, List<int> nodeString, out Crossing crossing, out int hitNode, double relTolerance = 1.0E-6, double absTolerance = 1.0E-4)
        {
            // Finds where a polyline first crosses a chain of mesh nodes. A hit is only accepted
            // when the polyline passes from left to right of the chain. It returns true with the
            // crossing, or false when nothing is crossed or when the polyline ends on a chain
            // node, which is then given in hitNode. Positions within relTolerance (a fraction of
            // segment length) or absTolerance (length units) count as touching.
            var poly = new Polyline(nodeString.Select(nIdx => NodePoints[nIdx]));
            //Deal with small graphical glitches
            if (popStop.IsNull())
            {
                // With no stop point, the polyline's last point is used.
                popStop = pline.LastPointOnPolyline();
            }
            // The stop and start are rewritten so neither sits on a zero-length part of a segment,
            // making segment indices line up with the points used.
            if (popStop.Fraction == 0 && popStop.SegmentIndex > 0)
            {
                popStop.Fraction = 1.0;
                popStop.SegmentIndex -= 1;
            }
            if (popStart.Fraction == 1)
            {
                popStart.Fraction = 0.0;
                popStart.SegmentIndex += 1;
            }
            crossing = new Crossing();
            hitNode = -1;
            int minIdx = -1;
            double minFrac = 0.0;
            double minFracX = 0.0;
            double minFracY = 0.0;
            // Includes the stop's segment.
            int endSeg = popStop.SegmentIndex + 1;
            int isl = popStart.SegmentIndex;
            for (; isl < endSeg; isl++)
            {
                Point poplow;
                if (isl == popStart.SegmentIndex)
                {
                    poplow = popStart.Point;
                }
                else
                {
                    poplow = pline.Points[isl];
                }
                Point pophigh;
                if (isl == popStop.SegmentIndex)
                {
                    pophigh = popStop.Point;
                }
                else
                {
                    pophigh = pline.Points[isl + 1];
                }
                // The current polyline segment, clipped to start and stop where they fall inside
                // it.
                var hiSeg = new Segment(poplow, pophigh);
                Segment convictSeg = Segment.NullSegment;
                double lowFrac = 1.0E6; //Frac in lowest segment of nodestring
                //Find which node string we intersect first (or maybe tell a node as exterior)
                for (int k = 0; k < nodeString.Count - 1; k++)
                {
                    var Point1 = NodePoints[nodeString[k]];
                    var Point2 = NodePoints[nodeString[k + 1]];
                    var seg0 = new Segment(Point1, Point2);
                    if (!hiSeg.IntersectPointCheckNodes(seg0, out var checkFracX, out var checkFracY, out var checkLowFrac, out var checkHighFrac)) continue;
                    // On the first segment, a hit at the very start is where the trace already is,
                    // so it is ignored.
                    if (isl == popStart.SegmentIndex && (checkLowFrac < relTolerance || checkLowFrac * hiSeg.Length < absTolerance)) continue;
                    // Only the earliest hit along this polyline segment is kept.
                    if (checkLowFrac >= lowFrac) continue;

                    lowFrac = checkLowFrac;
                    minIdx = k;
                    minFrac = checkHighFrac;
                    convictSeg = seg0;
                    minFracY = checkFracY;
                    minFracX = checkFracX;
                }

                // No hit on this segment.
                if (lowFrac > 1.0)
                {
                    continue;
                }
                else if (lowFrac >= 1.0 - relTolerance)
                {
                    // A hit at the very end is only meaningful on the final segment, where the
                    // polyline must end on a chain node. That node is reported and false is
                    // returned. An end partway along a chain edge throws.
                    if (popStop.SegmentIndex == isl)
                    {
                        if (minFrac <= relTolerance)
                        {
                            hitNode = nodeString[minIdx];
                            return false;
                        }
                        else if (minFrac >= 1.0 - relTolerance)
                        {
                            hitNode = nodeString[minIdx + 1];
                            return false;
                        }
                        else
                        {
                            throw new DynamicMeshException($"Multipoint ends at non-node location near {minFracX},{minFracY}");
                        }
                    }
                    continue;
                }
                // A hit strictly inside a chain edge. If the segment end lies right of that edge,
                // the crossing is accepted and the loop ends.
                if (minFrac > relTolerance && minFrac < 1.0 - relTolerance)
                {
                    var toLeft1 = convictSeg.PerpendicularSignedDistance(pophigh);
                    if (toLeft1 < 0)
                    {
                        break;
                    }
                    // Touching at the segment start while heading the other way is skipped.
                    if (lowFrac <= relTolerance)
                    {
                        continue;//Hit at the start, but from the wrong direction
                    }
                    throw new DynamicMeshException($"Multipoint intersected nodestring from wrong side at {minFracX},{minFracY}");
                }
                // A hit near a chain node in mid-segment is not handled and throws.
                throw new DynamicMeshException($"Multipoint has strange intersection near {minFracX},{minFracY}");
            }
            // Reaching here before the last segment means the loop broke on an accepted crossing.
            if (isl < endSeg)
            {
                // The half-edge comes from the two chain nodes, so its orient tells how the chain
                // edge relates to the stored face direction.
                crossing.halfEdge = NodesToHalfEdge(nodeString[minIdx], nodeString[minIdx + 1]);
                // The crossing position on the polyline is recovered by projecting the
                // intersection point.
                crossing.pop = pline.NearestPointOnPolyline(new Point(minFracX, minFracY));
                if (crossing.halfEdge.orient == 0)
                {
                    crossing.faceFraction = minFrac;
                }
                else
                {
                    crossing.faceFraction = 1 - minFrac;
                }
                return true;
            }
            return false;
        }
        public bool NextCrossingOfFace(Polyline pline, PointOnPolyline popStart, PointOnPolyline popStop, HalfEdge he, out Crossing crossing, double tolerance = 1E-06)
        {
            // The given tolerance becomes the relative tolerance, and the absolute tolerance keeps
            // its default.
            return NextCrossingOfFaces(pline, popStart, popStop, new List<int>() { HalfEdgeNodeBack(he), HalfEdgeNodeForward(he) }, out crossing, out var _, tolerance);
        }

        //Figure out the better scaling to stretchRateFromBoundary a sizeFunction to a given boundary
        public void ClipByScaleAndClearance(ConceptualMesh cmesh, int regionIdx, double stretchRateFromBoundary = 0.3, double clearanceFactor = 0.66, bool includeConstrained = true, ProgressReporter reporter = null)
        {
            // Repeatedly deletes boundary faces that do not fit a size function stretched out from
            // the region boundary, or whose clearance in a region triangulation is small. A pass
            // only looks at faces with at most one cell, and deletion exposes new boundary faces,
            // so passes repeat until one changes nothing. Cancelling returns immediately, skipping
            // the final removal of naked nodes.
            reporter ??= ProgressReporter.None();
            // The constant size of 1e6 is large enough that sizes come only from the
            // boundary-stretched function.
            var pave = new TrianglePaver(cmesh, regionIdx)
            {
                targetSizeFunction = new ConstantSizeFunction(1.0E6), //Bogus size function
                stretchRate = stretchRateFromBoundary
            };
            // The region triangulation is used for clearance queries.
            DynamicTINFactory<NativePredicates> dTIN = pave.InitializeTin();
            int lastHint = 0;
            // The size function is built from a clone, so it does not change the triangulation
            // used for clearance.
            var sizeFunction = pave.GetRegionSizeFunction(false, dTIN.Clone()); //No break, no hmask
            var ttSizeFunc = (TinSizeFunction)sizeFunction;
            bool doneAnything;
            do
            {
                if (reporter.CancelRequested)
                {
                    return;
                }
                doneAnything = false;
                foreach (int fIdx in FaceIterator())
                {
                    // Interior faces are never removed directly, only through cascades.
                    if (FaceCells[fIdx].A >= 0 && FaceCells[fIdx].B >= 0)
                    {
                        continue;
                    }
                    if (!includeConstrained && FaceConstraints[fIdx] >= 0)
                    {
                        continue;
                    }
                    // Faces with no cell on either side are removed outright.
                    if (FaceCells[fIdx].A < 0 && FaceCells[fIdx].B < 0)
                    {
                        DeleteFace(fIdx);
                        continue;
                    }
                    Segment s = FaceSegment(fIdx);
                    // Looks up the allowed length range at the face midpoint.
                    ttSizeFunc.QueryStretched(s.Midpoint(), true, out var max, out var min);
                    bool toDelete = false;
                    if (s.Length > max) toDelete = true;
                    if (s.Length < min) toDelete = true;
                    if (!toDelete)
                    {
                        var clear = dTIN.Clearance(s, ref lastHint); // The clearance, of the longest side left of the face
                                                                     //Arbitrary magic numbers, Edge must be at least something longer than DMB.ZERO, and the triangle must be "unhealthy" to get deleted,
                                                                     //  and the largest clearance must be pretty small as well
                        toDelete = clear > 1.0E-6 * s.Length && clear < s.Length * clearanceFactor;
                    }
                    // Deleting cascades to dependent elements, and the pass is marked so the loop
                    // runs again.
                    if (toDelete)
                    {
                        DeleteFaceCascade(fIdx);
                        doneAnything = true;
                        continue;
                    }
                }
            }
            while (doneAnything);
            DeleteNakedNodes();
        }

        private double SegmentPolygonDistance(Segment seg, Polygon poly, bool invert = false)
        {
            // The smaller signed distance of the two segment ends from the polygon, with the sign
            // flipped when invert is set.
            int inv = invert ? -1 : 1;
            return Math.Min(inv * poly.SignedPointToPolygonDistance(seg.A), inv * poly.SignedPointToPolygonDistance(seg.B));
        }

        /// <summary>
        /// Adds node-and-face chains, tied to new constraints, for every arc bounding a conceptual
        /// region: the outer boundary if wanted, arcs facing the region from each island, then
        /// breaklines if wanted. A shared map from conceptual node to new node lets arcs meeting at
        /// a conceptual node share one FIXED node here.
        /// </summary>
        public void AddNodeArcsWithConstraints(ConceptualMesh cmesh, int regionIdx, bool includeExterior = true, bool includeBreaklines = true)
        {
            Dictionary<int, int> nodeMap = new Dictionary<int, int>();
            if (includeExterior)
            {
                AddRegionNodeArcsWithConstraints(cmesh, regionIdx, regionIdx, nodeMap);
            }
            // Islands contribute only the arcs that border the region itself.
            foreach (var islandIdx in cmesh.CellIslandCells(regionIdx))
            {
                AddRegionNodeArcsWithConstraints(cmesh, regionIdx, islandIdx, nodeMap);
            }
            if (includeBreaklines)
            {
                foreach (var bLine in cmesh.CellBreaklines(regionIdx))
                {
                    AddArcWithConstraint(cmesh, bLine, nodeMap);
                }
            }
        }

        public void AddRegionNodeArcsWithConstraints(ConceptualMesh cmesh, int exteriorRegion, int regionToAdd, Dictionary<int, int> nodeMap)
        {
            var fList = cmesh.CellFaces[regionToAdd];
            for (int i = 0; i < fList.Count; i++)
            {
                var curEdge = fList[i];
                // When adding an island, only its arcs that face the exterior region are added.
                if (regionToAdd != exteriorRegion && cmesh.HalfEdgeToOppositeCell(curEdge) != exteriorRegion)
                {
                    continue;
                }
                AddArcWithConstraint(cmesh, curEdge.fIdx, nodeMap);
            }
        }

        public void AddArcWithConstraint(ConceptualMesh cmesh, int arcIdx, Dictionary<int, int> nodeMap)
        {
            Polyline addPolyline = cmesh.FaceNodeString[arcIdx];
            Polyline addPolylineSmooth = cmesh.FaceSmoothLine[arcIdx];
            //Examime first node of arc and assoccated arc constraint
            var constraint = constraints.Add(addPolylineSmooth, arcIdx);

            //Key is location of how to go from original to new
            List<int> aliegences = new List<int>();

            // The arc's first end reuses a node already made for that conceptual node, if there is
            // one.
            var fIdx = cmesh.FaceNodes[arcIdx].A;
            if (!nodeMap.TryGetValue(fIdx, out var newNode))
            {
                newNode = AddNode(addPolyline[0]);
                nodeMap[fIdx] = newNode;
            }

            aliegences.Add(newNode);
            // Arc end points are always FIXED, even when the node is reused.
            NodeConstraints[newNode] = ConstraintState.FIXED;
            // Interior points of the node string become nodes on the constraint, each joined to
            // the previous one by a constrained face. A 4-point string gives end node, two
            // interior nodes, end node, and three faces.
            for (int i = 1; i < addPolyline.Count - 1; i++)
            {
                newNode = AddNode(addPolyline[i]);
                aliegences.Add(newNode);
                NodeConstraints[newNode] = (ConstraintState)constraint;
                NodePointOnConstraint[newNode] = addPolylineSmooth.NearestPointOnPolyline(NodePoints[newNode]);
                var newFace = AddFace(aliegences[i - 1], aliegences[i]);
                FaceConstraints[newFace] = (ConstraintState)constraint;
            }
            // The arc's second end goes through the same reuse as the first.
            fIdx = cmesh.FaceNodes[arcIdx].B;
            if (!nodeMap.TryGetValue(fIdx, out newNode))
            {
                newNode = AddNode(addPolyline.Last());
                nodeMap[fIdx] = newNode;
            }
            aliegences.Add(newNode);
            NodeConstraints[newNode] = ConstraintState.FIXED;
            // The closing face joins the last interior node (or the first end, for a 2-point
            // string) to the far end.
            var finalFace = AddFace(aliegences[aliegences.Count - 2], aliegences[aliegences.Count - 1]);
            FaceConstraints[finalFace] = (ConstraintState)constraint;
        }


        #region GapFid

        //Determine the Gap polygon by examining boundary contours
        // Internal: If contain a line, triple it
        public ConceptualMesh UnmeshedBoundaryGaps()
        {
            // Builds a conceptual mesh of areas the mesh leaves uncovered, using the tree of
            // boundary cycles. Cycles become cells that share nodes wherever their points
            // coincide. Cells that should be meshed are marked TrianglePaver with stretch rate 0,
            // and island and head cells keep their default settings.
            CycleTree boundaryTree = CycleTree.CreateCycleTree(this);
            // The first child of the tree root is used as the working root.
            boundaryTree = boundaryTree.children[0];
            // Nodes are keyed by exact point, so cycles touching at identical coordinates share
            // nodes.
            var nodeMap = new Dictionary<Point, int>();

            // Adds each linear feature inside a cell as a chain of faces with that cell on both
            // sides.
            void AddLinearFeaturesToCellInterior(ConceptualMesh subMesh, int subCell, List<CycleTree.LinearFeature> features)
            {
                List<int> meldFaces = new List<int>();
                foreach (var feature in features)
                {
                    int prevNode = -1;
                    foreach (var point in feature.polyline)
                    {
                        //assume all linear features contain original nodes
                        if (!nodeMap.TryGetValue(point, out var curNode))
                        {
                            curNode = subMesh.AddNode(point);
                            nodeMap[point] = curNode;
                        }
                        if (prevNode >= 0)
                        {
                            // Both sides of the face name the same cell because the feature lies
                            // inside it.
                            meldFaces.Add(subMesh.AddFace(prevNode, curNode, subCell, subCell));
                        }
                        prevNode = curNode;
                    }
                }
            }

            int AddCellFromCycle(ConceptualMesh subMesh, CycleTree cycle, bool withLinearFeatures)
            {
                // Cycles with positive clockwise area are reversed before the cell is created.
                var reverseCell = cycle.cwArea > 0;

                var curCell = new List<int>();
                foreach (var point in cycle.poly)
                {
                    if (!nodeMap.TryGetValue(point, out var node))
                    {
                        node = subMesh.AddNode(point);
                        nodeMap[point] = node;
                    }
                    curCell.Add(node);
                }
                if (reverseCell)
                {
                    curCell.Reverse();
                }

                var newCell = subMesh.AddCellFromNodes(curCell);
                if (withLinearFeatures)
                {
                    AddLinearFeaturesToCellInterior(subMesh, newCell, cycle.linearFeatures);
                }
                return newCell;
            }

            ConceptualMesh toReturn = new ConceptualMesh();

            List<int> arcCells = new List<int>();
            // Two cases: the outer cycle matches its first child, or it does not. In the first
            // case that child becomes an outer gap cell with its linear features, and the
            // sub-islands of each island are gap cells too. In the second case the root's own
            // children are the gap cells.
            if (boundaryTree.Congruent(boundaryTree.children[0]))
            {
                //Exterior against interior boundaryTree case
                var ext = AddCellFromCycle(toReturn, boundaryTree.children[0], true);
                arcCells.Add(ext);
                foreach (var cycleIsland in boundaryTree.children[0].children)
                {
                    //islandCell
                    var island = AddCellFromCycle(toReturn, cycleIsland, false);
                    foreach (var cycleSubIsland in cycleIsland.children)
                    {
                        // A child identical to its parent is skipped so the same cycle is not
                        // added twice.
                        if (cycleSubIsland.Congruent(cycleIsland))
                        {
                            continue;
                        }
                        //subislandCell
                        var subIsland = AddCellFromCycle(toReturn, cycleSubIsland, true);
                        arcCells.Add(subIsland);

                        foreach (var cycleHead in cycleSubIsland.children)
                        {
                            //headCell
                            AddCellFromCycle(toReturn, cycleHead, false);
                        }
                    }
                }
            }
            else
            {
                //Boundary against interior cells (not in case above) case
                CycleTree curCycle = boundaryTree;
                foreach (var cycleSubIsland in curCycle.children)
                {
                    if (cycleSubIsland.Congruent(curCycle))
                    {
                        continue;
                    }
                    //subislandCell
                    var subIsland = AddCellFromCycle(toReturn, cycleSubIsland, true);
                    arcCells.Add(subIsland);

                    foreach (var cycleHead in cycleSubIsland.children)
                    {
                        //headCell
                        AddCellFromCycle(toReturn, cycleHead, false);
                    }
                }
            }

            // Only the gap cells collected above are marked for paving, and FillGaps skips every
            // other cell.
            foreach (var arc in arcCells)
            {
                var tmeta = toReturn.CellRegionMetadata[arc];
                tmeta.PatchType = Topology.PatchType.TrianglePaver;
                tmeta.StretchRate = 0;
                toReturn.CellRegionMetadata[arc] = tmeta;
            }

            return toReturn;
        }

        /// <summary>
        /// Empties the constraint set. When check is false, every live node and face is also reset
        /// to FREE first. When check is true, the per-element levels are left as they are.
        /// </summary>
        public void ClearConstraints(bool check = true)
        {
            foreach (int nIdx in NodeIterator())
            {
                if (!check)
                {
                    NodeConstraints[nIdx] = ConstraintState.FREE;
                }
            }

            foreach (int fIdx in FaceIterator())
            {
                if (!check)
                {
                    FaceConstraints[fIdx] = ConstraintState.FREE;
                }
            }

            constraints.Clear();
        }
        /// <summary>
        /// Fills uncovered boundary gaps. For each gap cell to be paved, it generates a triangle
        /// mesh with stretch rate 0, smooths it, removes its constraints and merges it into this
        /// mesh. Merging shares nodes within the default tolerance, which ties the patches to
        /// existing boundary nodes. Progress is reported about every 1% of cell slots, and
        /// cancelling stops before the next cell.
        /// </summary>
        public void FillGaps(ProgressReporter reporter = null)
        {
            reporter ??= ProgressReporter.None();

            ConceptualMesh gapMesh = UnmeshedBoundaryGaps();
            //kept track of tins created in case they are worth re-using
            List<SlidingMesh> gapSlide = new List<SlidingMesh>();

            // Progress is counted over all cell slots, including deleted ones. The rate is at
            // least 1 to avoid a modulo by zero.
            int updateRate = (int)(gapMesh.CellDeleted.Count / 100.0);
            if (updateRate == 0)
            {
                updateRate = 1;
            }
            int workCounter = 0;
            foreach (int cIdx in gapMesh.CellIterator())
            {
                if (workCounter % updateRate == 0)
                {
                    reporter.ReportProgressFraction((float)workCounter / (float)gapMesh.CellDeleted.Count);
                }
                workCounter++;
                if (reporter.CancelRequested)
                {
                    return;
                }
                // Only cells marked for paving by UnmeshedBoundaryGaps are filled.
                if (gapMesh.CellRegionMetadata[cIdx].PatchType != Topology.PatchType.TrianglePaver)
                {
                    continue;
                }


                TrianglePaver pGen = new TrianglePaver(gapMesh, cIdx)
                {
                    stretchRate = 0.0
                };
                // Builds the size function from the gap cell itself before generating.
                pGen.sizeFunction = pGen.GetRegionSizeFunction();
                var toAdd = pGen.Generate();
                //Skip checking for junctions as unconstrained gap mesh guarantees false
                var mSmoother = new MeshSmoother(toAdd, toAdd.InternalNodes());
                // Three smoothing passes, moving only the new patch's interior nodes.
                mSmoother.Optimize(3);
                gapSlide.Add(toAdd);
                // The patch's constraints are cleared so merging adds no constraints here and
                // brings every node and face in as FREE.
                toAdd.ClearConstraints(false);

                // Each merge rebuilds the arc lookup, which is empty for a patch with no
                // constraints.
                MergeMesh(toAdd);
            }
        }
        #endregion

    }
}
