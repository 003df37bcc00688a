/*
 * Builds the four sides of a quad patch from the ring of half-edges around one mesh cell, then
 * edits those sides so skewed sides can be handled. FromConceptualMesh calls MergeFaces, which
 * splits the ring at the four joints with the largest turning value into four PatchSide objects.
 * It then snapshots each side's pieces and polylines as the Original* fields, computes skew
 * angles, optionally registers constraints, and finally extends or trims skewed sides. Append,
 * Prepend, TrimStart and TrimEnd edit Smooth and Nodes and record prefix/suffix counters, which
 * NodeToPiece uses to map node indices back onto the original pieces for constraint lookups. In a
 * side list, (i + 1) % 4 is the next side and (i + 3) % 4 the previous one.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.Transformers;
using Utility.Extensions;

namespace Geospatial.Vectors.MeshTopology
{
    public class PatchSide
    {
        public const int SOUTH = 0;
        public const int EAST = 1;
        public const int NORTH = 2;
        public const int WEST = 3;

        public ConceptualMesh conceptualMesh { get; private set; }
        /// <summary>
        /// Half-edges covering this side in traversal order. After an extend or trim it can hold
        /// NullHalfEdge entries that stand for constructed geometry with no mesh face.
        /// </summary>
        public List<HalfEdge> SidePieces;

        /// <summary>
        /// Snapshot taken in FromConceptualMesh right after MergeFaces. OriginalNodes and
        /// OriginalSmooth start as the same instances as Nodes and Smooth, which is why Append and
        /// Prepend clone before editing.
        /// </summary>
        public List<HalfEdge> OriginalPieces;
        public Polyline OriginalNodes;
        public Polyline OriginalSmooth;
        public Polyline Smooth;
        public Polyline Nodes;
        /// <summary>
        /// One entry per original piece, filled by AddToConstraints; constraint getters index it
        /// with the piece index returned by NodeToPiece.
        /// </summary>
        public List<int> ConstraintIndexes;
        /// <summary>
        /// Starts as the common FaceHalfArcAngle of the side's pieces. It is set to 0 when the skew
        /// is small, or once an extend or trim has handled it. originalSkewAngle keeps the value
        /// from before that handling.
        /// </summary>
        public float skewAngle;
        public float originalSkewAngle;
        /// <summary>
        /// Node segments added at the front or back by the last Prepend or Append. The value is
        /// overwritten, not accumulated.
        /// </summary>
        public int prefixExtendedCount;
        public int suffixExtendedCount;
        /// <summary>
        /// Nodes removed from the front or back by TrimStart or TrimEnd. NodeToPiece shifts indices
        /// by prefixTrimmed - prefixExtendedCount.
        /// </summary>
        public int prefixTrimmed;
        public int suffixTrimmed;

        /// <summary>
        /// Starts an empty side. Smooth and Nodes stay null until MergeFaces assigns them or a
        /// first Append is applied.
        /// </summary>
        public PatchSide(ConceptualMesh conceptualMesh)
        {
            this.conceptualMesh = conceptualMesh;
            Smooth = null;
            Nodes = null;
            SidePieces = new List<HalfEdge>();
            ConstraintIndexes = null;
        }

        /// <summary>
        /// Copies SidePieces, Smooth, Nodes and ConstraintIndexes into new containers, but shares
        /// the Original* references. orig must already have ConstraintIndexes set, because List's
        /// copy constructor throws on null.
        /// </summary>
        public PatchSide(PatchSide orig)
        {
            this.conceptualMesh = orig.conceptualMesh;
            this.SidePieces = new List<HalfEdge>(orig.SidePieces);
            this.OriginalPieces = orig.OriginalPieces;
            this.OriginalNodes = orig.OriginalNodes;
            this.OriginalSmooth = orig.OriginalSmooth;
            this.Smooth = new Polyline(orig.Smooth);
            this.Nodes = new Polyline(orig.Nodes);
            this.ConstraintIndexes = new List<int>(orig.ConstraintIndexes);
            this.skewAngle = orig.skewAngle;
            this.originalSkewAngle = orig.originalSkewAngle;
            this.prefixExtendedCount = orig.prefixExtendedCount;
            this.suffixExtendedCount = orig.suffixExtendedCount;
            this.prefixTrimmed = orig.prefixTrimmed;
            this.suffixTrimmed = orig.suffixTrimmed;
        }


        /// <summary>
        /// Chooses how FromConceptualMesh deals with a side whose pieces lean at a skew angle. Only
        /// ExtendSkewedFaces and TrimSkewedFaces change geometry here; ExtendSkewedFaces also makes
        /// SetSideAngles throw on inconsistent or adjacent skews.
        /// </summary>
        public enum SkewMethod { IgnoreSkew, ExtendSkewedFaces, TrimSkewedFaces, LaplaceSkewBC };

        /// <summary>
        /// The order of steps matters. SetSideAngles reads neighbours' OriginalPieces, so the
        /// snapshot must come first. AddToConstraints indexes SidePieces by original piece, so it
        /// must run before extend or trim replace SidePieces with NullHalfEdge.
        /// </summary>
        static public List<PatchSide> FromConceptualMesh(ConceptualMesh mesh, int cIdx, VirtualConstraints constraints = null, SkewMethod skewMethod = SkewMethod.IgnoreSkew)
        {
            // Four joints are needed to pick four prongs in MergeFaces; a cell with fewer faces
            // cannot form four sides.
            if (mesh.CellFaces[cIdx].Count < 4)
            {
                throw new System.ArgumentException($"QuadPatch {cIdx} requires at least 4 arcs, has {mesh.CellFaces[cIdx].Count}");
            }
            List<PatchSide> Sides = MergeFaces(mesh, mesh.CellFaces[cIdx]);
            foreach (PatchSide side in Sides)
            {
                // ToList copies the piece list, while OriginalNodes and OriginalSmooth alias the
                // live polylines until Append or Prepend clone them.
                side.OriginalPieces = side.SidePieces.ToList();
                side.OriginalNodes = side.Nodes;
                side.OriginalSmooth = side.Smooth;
            }

            SetSideAngles(Sides, mesh, skewMethod);
            if (constraints != null)
                foreach (PatchSide side in Sides)
                    side.AddToConstraints(constraints);

            if ( skewMethod == SkewMethod.ExtendSkewedFaces)
            {
                ExtendSkewSides(ref Sides, mesh);
            }
            else if (skewMethod == SkewMethod.TrimSkewedFaces)
            {
                TrimSkewSides(ref Sides, mesh);
            }

            return Sides;
        }

        /// <summary>
        /// Assumes exactly four sides. For each side, it takes the shared skew angle of its pieces,
        /// then drops skews whose sideways offset is small compared with the neighbouring end
        /// segments.
        /// </summary>
        static private void SetSideAngles(List<PatchSide> Sides, ConceptualMesh mesh, SkewMethod skewMethod)
        {
            // Find the sum of the skew angle for each side
            for (int sIdx = 0; sIdx < 4; sIdx++)
            {
                PatchSide Side = Sides[sIdx];
                // NaN marks "no piece seen yet". If pieces disagree, the angle is reset to NaN,
                // unless ExtendSkewedFaces is set, in which case the method throws instead.
                Side.skewAngle = float.NaN;
                foreach (HalfEdge he in Side.SidePieces)
                {
                    var pieceSkewAngle = mesh.FaceHalfArcAngle[he.fIdx][he.orient];
                    if (float.IsNaN(Side.skewAngle))
                        Side.skewAngle = pieceSkewAngle;
                    else if (Side.skewAngle != pieceSkewAngle)
                    {
                        if (skewMethod == SkewMethod.ExtendSkewedFaces)
                        { 
                            throw new DynamicMeshException("Quad side has pieces with different skew angle.");
                        }
                        Side.skewAngle = float.NaN;
                        break;
                    }
                }
                // Go through each head and tail
                if (Side.skewAngle != 0)
                {
                    double skewAngleDistance;

                    // Sideways displacement of the side's far end at this skew. Example: Nodes
                    // length 10 and angle 0.3 give 10 × sin 0.3 ≈ 2.96.
                    skewAngleDistance = Side.Nodes.Length * Math.Sin(Math.Abs(Side.skewAngle));

                    //Will only be skewed or half skewed if least one of the neighboring faces are non-regular shaped
                    //if the skewAngle is large, then trim or extending side is fine
                    //if the skewAngle is relatively small, then set skewAngle to be zero
                    //this can have possible side effects
                    //compare side.Smooth.Length * sin(abs(skewAngle)) with the average side piece length of the N-S side

                    HalfEdge nextFaceFirstArc = Sides[(sIdx + 1) % 4].OriginalPieces.First();
                    // The neighbour pieces touching this side are the first original piece of the
                    // next side and the last original piece of the previous side. Their end
                    // segments give the local mesh spacing at the two corners.
                    HalfEdge prevFaceLastArc = Sides[(sIdx + 3) % 4].OriginalPieces.Last();

                    var nextFaceFirstPolyline = mesh.FaceSmoothLine[nextFaceFirstArc.fIdx];
                    var prevFaceLastPolyline = mesh.FaceSmoothLine[prevFaceLastArc.fIdx];

                    var nextFaceFirstSegment =
                        mesh.FaceDiscretization[nextFaceFirstArc.fIdx].EndSegment(nextFaceFirstPolyline, nextFaceFirstArc.orient);
                    var prevFaceLastSegment =
                        mesh.FaceDiscretization[prevFaceLastArc.fIdx].EndSegment(prevFaceLastPolyline, prevFaceLastArc.orient);

                    var avgEndSegmentLen = (nextFaceFirstSegment.Length + prevFaceLastSegment.Length) / 2.0;
                    // Example: a displacement of 2.96 against end segments of 4 and 6 (average 5)
                    // gives a ratio of 0.59, so the skew is kept. At angle 0.2 the displacement is
                    // about 1.99, the ratio is 0.40, and the skew is zeroed.
                    if (skewAngleDistance / avgEndSegmentLen < 0.5)
                        Side.skewAngle = 0;

                }
                // Recorded before any extend or trim sets skewAngle to 0. TrimSkewSides also
                // zeroes it when it has to skip a side.
                Side.originalSkewAngle = Side.skewAngle;
            }

            if (skewMethod == SkewMethod.ExtendSkewedFaces)
            {
                //if skewing,
                //Both ends of a side cannot be skew
                //Would be a self intersecting polygon
                for (int sIdx = 0; sIdx < 4; sIdx++)
                {
                    // Checks each pair of neighbours, including side 3 with side 0, because
                    // ExtendSkewSides moves a shared corner for each skewed side.
                    if (Sides[sIdx].skewAngle != 0.0 && Sides[(sIdx + 1) % 4].skewAngle != 0)
                    {
                        throw new DynamicMeshException("Adjacent quad sides are both skew");
                    }
                }
            }

        }

        // Takes a list of arcs that span an edge of the mesh
        // Merges sequential arcs that have the same colinear/angular distance
        // from the x-axis to form a "side" of a quad.
        // Also, re-orients all arcs to all "point" the same direction
        static public List<PatchSide> MergeFaces(ConceptualMesh mesh, List<HalfEdge> faces)
        {
            //We need to turn the cell faces into point location that the side traverses
            static double FaceEndBearing(int fIdx, int end, ConceptualMesh mesh)
            {
                // Returns the bearing leaving the face at the given end, where 0 is the start and
                // 1 is the end of the stored line.
                var l = mesh.FaceSmoothLine[fIdx];
                var disc = mesh.FaceDiscretization[fIdx];

                // With no discretization, the bearing comes from the smooth line itself. The first
                // segment's bearing is turned by π, so at end 0 it also points away from the face.
                if (disc == null)
                {
                    if (end == 0)
                        return (l.Segments[0].Bearing + Math.PI) % (Math.PI * 2);
                    else
                        return l.Segments.Last().Bearing;
                }
                var bear = disc.EndBearing(l, end);
                return bear;


            }
            List<double> annularBearingsFromHorizontal = new List<double>();
            for (int i = 0; i < faces.Count; i++)
            {
                HalfEdge left = faces[i];
                HalfEdge right = faces[(i + 1) % faces.Count];
                // For the joint after face i, wLeft is the far end of the left half-edge in its
                // traversal direction and wRight is the near end of the right one; orient decides
                // which stored end that is.
                double wLeft = FaceEndBearing(left.fIdx, 1 - left.orient, mesh);
                double wRight = FaceEndBearing(right.fIdx, right.orient, mesh);
                double w3 = wRight + Math.PI - wLeft;
                // Wraps the turning value into [-π, π) whenever w3 + 3π is positive. Example: w3 =
                // 4 gives (4 + 9.425) % 6.283 − π ≈ −2.283, which is 4 − 2π.
                w3 = (w3 + 3 * Math.PI) % (Math.PI * 2) - Math.PI;
                annularBearingsFromHorizontal.Add(-w3);
            }

            var idxs = Enumerable.Range(0, faces.Count).ToArray();
            // Sorts a temporary copy of the keys and carries idxs along with it, so idxs lists
            // joint indices in ascending key order while the bearing list stays unsorted.
            Array.Sort(annularBearingsFromHorizontal.ToArray(), idxs);

            // Because the key is −w3, the first four indices are the joints with the largest w3.
            // Joint i lies between face i and face (i + 1) mod Count.
            List<int> Prongs = idxs.Take(4).ToList();

            //Merge halfedges into quad sides
            var Sides = new List<PatchSide>();
            PatchSide prevSide = null;
            // Adds face idx to the open side and closes that side when joint idx is a prong. Since
            // Prongs holds four distinct indices, exactly four sides are produced.
            void AddFace(HalfEdge hf, int idx)
            {
                // Falls back to simple geometry when the face has no node string. Both lines are
                // cloned before reversal, so shared mesh polylines are never flipped in place.
                var geo = mesh.FaceNodeString[hf.fIdx] ?? mesh.FaceSimpleGeometry(hf.fIdx);
                var smo = mesh.FaceSmoothLine[hf.fIdx];
                if (hf.orient == 1)
                {
                    geo = geo.Clone();
                    smo = smo.Clone();
                    geo.Reverse();
                    smo.Reverse();
                }

                // if we have no previous side, then start a new side
                if (prevSide == null)
                {
                    // A new side clones the polylines, because later Append calls edit Smooth and
                    // Nodes in place.
                    prevSide = new PatchSide(mesh);
                    prevSide.Smooth = smo.Clone();
                    prevSide.Nodes = geo.Clone();
                    prevSide.SidePieces.Add(hf);
                }
                else
                {
                    // the start of this face (geo[0]) should be the same as the end
                    // of the previous side (Nodes.Last())
                    prevSide.Append( smo, geo, hf);
                }
                // if this is one of the four largest angles, increment to the next side
                if (Prongs.Contains(idx))
                {
                    // The side ends at a prong joint. The next face starts a fresh side.
                    Sides.Add(prevSide);
                    prevSide = null;
                }
            }
            for (int i = 0; i < faces.Count; i++)
                AddFace(faces[i], i);
            // Faces after the last prong belong to the side that wraps past index 0. They are
            // joined with Sides[0] so that side is continuous. Example: with prongs {1,3,4,6} and
            // 8 faces, face 7 is placed before faces 0 and 1.
            if (prevSide != null)
            {
                prevSide.Append(Sides[0], false);
                Sides[0] = prevSide;
            }
            return Sides;
        }
        /// <summary>
        /// Handles skewed sides by extending their neighbours
        /// </summary>
        /// <param name="Sides"></param>
        public static void ExtendSkewSides(ref List<PatchSide> Sides, ConceptualMesh cmesh)
        {
            // For each skewed side, moves one of its ends onto a new point p1p and lengthens the
            // neighbour at that corner by a straight segment, so this side meets the neighbour
            // without skew.
            for (int sIdx = 0; sIdx < 4; sIdx++)
            {
                var skewAngle = Sides[sIdx].skewAngle;

                if (skewAngle != 0.0)
                {
                    Point p1 = Sides[sIdx].Nodes.First();
                    Point p2 = Sides[sIdx].Nodes.Last();
                    Point p1p;


                    // A negative skew moves the start. p1p = p2 + cos(θ)·R(p1 − p2), where R
                    // rotates by −skewAngle. This is the projection of p1 onto the line through p2
                    // in the rotated direction.
                    if (skewAngle < 0)
                    {
                        //extend side, and its neighbors
                        p1p = p2 + (p1 - p2).Rotate(-skewAngle) * Math.Cos(skewAngle);
                        // The previous side ends at p1, so it is lengthened from p1 to p1p.
                        int altIdx = (sIdx + 3) % 4;

                        var polyline = new Polyline(2) { p1, p1p };
                        var nodeLine = Sides[altIdx].Nodes;
                        var confirmRatio = nodeLine.Segments.Last();
                        // The new segment is split at the spacing of the previous side's last node
                        // segment, so the added nodes continue its local spacing.
                        var finalLen = confirmRatio.Length;

                        double discRatio;
                        var discPolyline = polyline.DiscretizeLine(finalLen, out discRatio);

                        var smoothLine = Sides[sIdx].Smooth.Clone();
                        var nodesLine = Sides[sIdx].Nodes.Clone();
                        // Warp receives p1p as the new start and NullPoint for the end, so only
                        // the start is moved.
                        smoothLine.Warp(p1p, Point.NullPoint);
                        nodesLine.Warp(p1p, Point.NullPoint);

                        //do the work to fill the constructed polyline
                        //from nodeLine to P1
                        Sides[altIdx].Append(polyline, discPolyline, HalfEdge.NullHalfEdge);

                        //Add nodeLine to this side
                        Sides[sIdx].Smooth = smoothLine;
                        // The side no longer matches any mesh face, so its pieces collapse to a
                        // single NullHalfEdge.
                        Sides[sIdx].Nodes = nodesLine;
                        Sides[sIdx].SidePieces.Clear();
                        Sides[sIdx].SidePieces.Add(HalfEdge.NullHalfEdge);

                        Sides[sIdx].skewAngle = 0.0f;//now is an orthogonal socket!
                    }
                    else
                    {
                        //extend a face in the opposite direction
                        //extend side, and its neighbors
                        p1p = p1 + (p2 - p1).Rotate(-skewAngle) * Math.Cos(skewAngle);
                        // A positive skew moves the end: p1p is the projection of p2 onto the
                        // rotated line through p1. The next side, which starts at p2, is prefixed
                        // with the p1p→p2 segment.
                        int altIdx = (sIdx + 1) % 4;


                        var polyline = new Polyline(2) {p1p, p2 };
                        var nodeLine = Sides[altIdx].Nodes;
                        // The spacing is taken from the next side's first node segment, because
                        // the new segment is inserted in front of it.
                        var confirmRatio = nodeLine.Segments.First();
                        var finalLen = confirmRatio.Length;

                        double discRatio;
                        var discPolyline = polyline.DiscretizeLine(finalLen, out discRatio);


                        var smoothLine = Sides[sIdx].Smooth.Clone();
                        var nodesLine = Sides[sIdx].Nodes.Clone();

                        // Warp keeps the start (NullPoint) and moves the end to p1p.
                        smoothLine.Warp(Point.NullPoint, p1p);
                        nodesLine.Warp(Point.NullPoint, p1p);

                        //do the work to fill the constructed polyline
                        //from P1p to new node
                        Sides[altIdx].Prepend( polyline, discPolyline, HalfEdge.NullHalfEdge);

                        //Add nodeLine to this side
                        Sides[sIdx].Smooth = smoothLine;
                        Sides[sIdx].Nodes = nodesLine;
                        Sides[sIdx].SidePieces.Clear();
                        Sides[sIdx].SidePieces.Add(HalfEdge.NullHalfEdge);

                        Sides[sIdx].skewAngle = 0.0f;//now is an orthogonal socket!
                    }


                }


            }

        }

        /// <summary>
        /// Handles skewed sides and trims sides
        /// </summary>
        /// <param name="Sides"></param>
        public static void TrimSkewSides(ref List<PatchSide> Sides, ConceptualMesh cmesh)
        {
            // For each skewed side, cuts the neighbour at the node nearest this side's free
            // corner. It then replaces this side with a straight, evenly divided line from that
            // corner to the cut point.
            for (int sIdx = 0; sIdx < 4; sIdx++)
            {
                var skewAngle = Sides[sIdx].skewAngle;

                if (skewAngle != 0.0)
                {
                    Point p1 = Sides[sIdx].Nodes.First();
                    Point p2 = Sides[sIdx].Nodes.Last();


                    if (skewAngle < 0)
                    {
                        // A negative skew is handled against the next side, using the node on it
                        // nearest to this side's start p1.
                        int adjSide = (sIdx + 1) % 4;
                        var adjNodes = Sides[adjSide].Nodes;

                        int nearestIdx = adjNodes.NearestPoint(p1);

                        // Index 0 would cut nothing from the neighbour, so the skew is dropped and
                        // the side is kept as it is.
                        if (nearestIdx == 0)
                        {
                            Sides[sIdx].skewAngle = 0;
                            Sides[sIdx].originalSkewAngle = 0;
                            continue;//Tried to trim a point out, just keep going!
                        }
                        Point adjPoint = adjNodes[nearestIdx];

                        var polyline = new Polyline(2) { p1, adjPoint };

                        Polyline discPolyline = null;

                        int totalPiecesSize;
                        // Node count for the new line. This side's count is used unless
                        // SkewMatchesAdjacent holds for it but fails for the opposite side, in
                        // which case the opposite side's count is used.
                        if (!HybridQuadPatch.SkewMatchesAdjacent(cmesh, Sides, sIdx))
                        {
                            totalPiecesSize = Sides[sIdx].Nodes.Count;
                        }
                        else if (!HybridQuadPatch.SkewMatchesAdjacent(cmesh, Sides, (sIdx + 2) % 4))
                        {
                            totalPiecesSize = Sides[(sIdx + 2) % 4].Nodes.Count;
                        }
                        else {
                            totalPiecesSize = Sides[sIdx].Nodes.Count;
                        }
                        // Splits the p1→adjPoint line into the chosen count; the last argument is
                        // 1.
                        DiscretizeLine.DiscretizeByCount(polyline, ref discPolyline, totalPiecesSize,1);

                        // Drops the nodes before nearestIdx from the neighbour, so it now starts
                        // at adjPoint, where the new line ends.
                        Sides[adjSide].TrimStart(nearestIdx);
                        Sides[sIdx].Smooth = discPolyline;
                        // Smooth and Nodes are assigned the same Polyline instance.
                        Sides[sIdx].Nodes = discPolyline;
                        Sides[sIdx].SidePieces.Clear();
                        Sides[sIdx].SidePieces.Add(HalfEdge.NullHalfEdge);
                        Sides[sIdx].skewAngle = 0.0f;//now is an orthogonal socket!
                    }
                    else
                    {
                        // A positive skew is handled against the previous side, using the node on
                        // it nearest to this side's end p2.
                        int adjSide = (sIdx + 3) % 4;
                        var adjNodes = Sides[adjSide].Nodes;

                        int nearestIdx = adjNodes.NearestPoint(p2);
                        // The last index would cut nothing from the previous side, so the skew is
                        // dropped instead.
                        if ( nearestIdx == adjNodes.PointCount-1)
                        {
                            Sides[sIdx].skewAngle = 0;
                            Sides[sIdx].originalSkewAngle = 0;
                            continue;//Tried to trim a point out, just keep going!
                        }
                        Point adjPoint = adjNodes[nearestIdx];

                        // The new side runs from the cut point on the previous side to this side's
                        // end p2.
                        var polyline = new Polyline(2) {adjPoint, p2 };

                        Polyline discPolyline = null;

                        int totalPiecesSize;
                        if (!HybridQuadPatch.SkewMatchesAdjacent(cmesh, Sides, sIdx))
                        {
                            totalPiecesSize = Sides[sIdx].Nodes.Count;
                        }
                        else if (!HybridQuadPatch.SkewMatchesAdjacent(cmesh, Sides, (sIdx + 2) % 4))
                        {
                            totalPiecesSize = Sides[(sIdx + 2) % 4].Nodes.Count;
                        }
                        else
                        {
                            totalPiecesSize = Sides[sIdx].Nodes.Count;
                        }
                        DiscretizeLine.DiscretizeByCount(polyline, ref discPolyline, totalPiecesSize,1);


                        // Keeps the previous side's nodes 0..nearestIdx, so it ends at adjPoint,
                        // where the new line starts.
                        Sides[adjSide].TrimEnd(nearestIdx);
                        Sides[sIdx].Smooth = discPolyline;
                        Sides[sIdx].Nodes = discPolyline;
                        Sides[sIdx].SidePieces.Clear();
                        Sides[sIdx].SidePieces.Add(HalfEdge.NullHalfEdge);
                        Sides[sIdx].skewAngle = 0.0f;//now is an orthogonal socket!
                    }


                }


            }

        }

        /// <summary>
        /// Example: [S0,S1,S2,S3] becomes [S1,S2,S3,S0].
        /// </summary>
        public static void RotateSidesOnce(List<PatchSide> Sides)
        {
            Sides.Add(Sides[0]);
            Sides.RemoveAt(0);
        }

        public static void RotateToMatchTransform(List<PatchSide> Sides, Transformers.ISpatialTransformer transform)
        {
            // For a quad transform, the shift is the index of the transform's side whose original
            // pieces contain this list's first original piece. If none contains it, shift ends at
            // 4.
            if (transform is QuadTransformBase qtb)
            {
                HalfEdge leftSide = Sides[0].OriginalPieces[0];
                int shift;
                for (shift = 0; shift < 4; shift++)
                    if (qtb.Sides[shift].OriginalPieces.Contains(leftSide))
                        break;
                Sides.RotateForward(shift);
                return;
            }
            // An affine (or other transform) does not come with a piece orientation; just rotate until
            // the image of the origin being on the left side
            // Odd solution used because of how Transform work against points currently.
            var p00 = transform.Transform(new Point(0,0));
            // Rotates at most four times, until side 0's first piece starts within 0.001 of the
            // transformed origin. With no match, the four rotations restore the starting order.
            for (int i = 0; i < 4; i++)
            {
                if (Sides[0].PieceSmooth(0).First().DistanceTo(p00) < 0.001)
                    break;
                RotateSidesOnce(Sides);
            }
            return;
        }

        /// <summary>
        /// With orient 0, this returns the mesh's own FaceSmoothLine instance, so callers must not
        /// edit it. With orient 1, it returns a reversed clone. A null half-edge is not handled
        /// here.
        /// </summary>
        public Polyline PieceSmooth(int i)
        {
            var he = SidePieces[i];
            var pie = conceptualMesh.FaceSmoothLine[he.fIdx];
            if (he.orient == 1)
            {
                pie = pie.Clone();
                pie.Reverse();
            }
            return pie;
        }
        /// <summary>
        /// Same as PieceSmooth, but for node strings, falling back to FaceSimpleGeometry when the
        /// face has none.
        /// </summary>
        public Polyline PieceNodes(int i)
        {
            var he = SidePieces[i];
            var p = conceptualMesh.FaceNodeString[he.fIdx] ?? conceptualMesh.FaceSimpleGeometry(he.fIdx);

            if (he.orient == 1)
            {
                p = p.Clone();
                p.Reverse();
            }
            return p;
        }

        /// <summary>
        /// FIXED and DISCRETIZED both count as discretized. A NullHalfEdge has no face and is
        /// reported as not discretized.
        /// </summary>
        public bool IsDiscretized(HalfEdge he)
        {
            if (he.IsNull())
            {
                return false;
            }
            FaceDiscretizationState state = conceptualMesh.FaceNodeState[he.fIdx];
            return state == FaceDiscretizationState.FIXED || 
                state == FaceDiscretizationState.DISCRETIZED;
        }

        /// <summary>
        /// Example: pieces of length 10 and 6 with 5 and 3 segments give 16 / 8 = 2. A side with
        /// only null pieces gives 0 / 0, which is NaN as a double.
        /// </summary>
        public double MeanLocalScale()
        {
            ApproximateLocalDiscretization(out double totalLength, out int totalCount);
            return totalLength / totalCount;
        }
        public void ApproximateLocalDiscretization(out double totalLength, out int totalCount)
        {
            totalLength = 0.0;
            totalCount = 0;
            // Accumulate totalLength and totalCount over all arcs in side
            foreach (HalfEdge he in SidePieces)
            {
                if (he.IsNull())
                    continue;
                Polyline p = null;
                // Discretized or fixed faces use their stored node string. Other faces get a
                // temporary discretization of their smooth line, which is not stored back on the
                // mesh.
                if (conceptualMesh.FaceNodeState[he.fIdx] == FaceDiscretizationState.DISCRETIZED || conceptualMesh.FaceNodeState[he.fIdx] == FaceDiscretizationState.FIXED)
                {
                    p = conceptualMesh.FaceNodeString[he.fIdx];
                }
                else
                {
                    conceptualMesh.FaceDiscretization[he.fIdx].Apply(conceptualMesh.FaceSmoothLine[he.fIdx], ref p);
                }
                totalLength += p.Length;
                totalCount += p.SegmentCount;
            }
        }

        // Compute approximate number of cells on this side
        public double ApproxLocalCount()
        {
            // Returns the summed segment count, ignoring totalLength.
            ApproximateLocalDiscretization(out double totalLength, out int totalCount);
            return totalCount;
        }

        /// <summary>
        /// nodes is a full node list for this side in traversal order. It is cut into one run per
        /// piece at each piece's end node, and the runs are written back to faces that are not yet
        /// discretized.
        /// </summary>
        public void UpdateNodes(ConceptualMesh cmesh, List<Point> nodes, 
            bool onlyRefine = false, bool setArcsToDiscretized = true)
        {
            // nIdx is shared by all pieces. The end node found for one piece is not consumed, so
            // it also becomes the first node of the next piece's run.
            int nIdx = 0;
            for(int k = 0; k < SidePieces.Count; k ++)
            {
                HalfEdge h = SidePieces[k];
                Point end;
                // A null piece has no face nodes. It runs until the start node of the next piece.
                // A null last piece is skipped and consumes nothing.
                if(h.IsNull())
                {
                    if (k + 1 == SidePieces.Count)
                        continue;
                    HalfEdge h2 = SidePieces[k + 1];
                    end = cmesh.NodePoints[cmesh.HalfEdgeNodeBack(h2)];
                }
                else
                {
                    end = cmesh.NodePoints[cmesh.HalfEdgeNodeForward(h)];
                }
                
                var piece = new List<Point>();
                // Build up a polyline until we find the end of h
                for(; nIdx < nodes.Count; nIdx ++)
                {
                    // Matching uses Point equality, so the end node must appear in nodes exactly
                    // as stored in NodePoints. If it is never found, the run takes all remaining
                    // nodes.
                    if (nodes[nIdx] == end)
                        break;
                    else
                        piece.Add(nodes[nIdx]);
                }
                // If h is not a null halfedge, and its not already discretized
                if (!h.IsNull() && !IsDiscretized(h))
                {
                    // Final end condition
                    if (nIdx < nodes.Count)
                    {
                        // The shared end node closes this run; it is only missing when the list
                        // ran out before the end was found.
                        piece.Add(nodes[nIdx]);
                    }

                    // Node strings are stored in face direction, so runs for reversed half-edges
                    // are flipped first.
                    if (h.orient == 1)
                        piece.Reverse();
                    var pl = new Polyline(piece);

                    // With onlyRefine, an existing node string is replaced only by one with at
                    // least as many points. Otherwise the run always replaces it.
                    if (cmesh.FaceNodeString[h.fIdx] == null ||
                        pl.Count >= cmesh.FaceNodeString[h.fIdx].Count ||
                        !onlyRefine)
                    {
                        cmesh.FaceNodeString[h.fIdx] = pl;
                    }

                    // Faces already FIXED or DISCRETIZED never get here, so their node strings and
                    // states stay untouched.
                    if (setArcsToDiscretized)
                    {
                        cmesh.FaceNodeState[h.fIdx] = FaceDiscretizationState.DISCRETIZED;
                    }
                }
            }
        }

        // Which piece does this PointOnPolyline belong to. 
        // Assumes an end halfedge can be null
        public int FindPiece(PointOnPolyline pop)
        {
            // Subtracts each piece's smooth segment count until the segment index falls inside a
            // piece. Example: pieces of 3, 4 and 2 segments with SegmentIndex 5 gives piece 1.
            int remaining = pop.SegmentIndex;
            Polyline pl = null;
            int i;
            // The last piece is never measured, so a null last piece is fine, and any index past
            // the others maps to the last piece.
            for (i = 0; i < SidePieces.Count - 1; i++)
            {
                pl = PieceSmooth(i);
                if (remaining < pl.Segments.Count)
                    break;
                else
                {
                    remaining -= pl.Segments.Count;
                }
            }
            return i;
        }

        // Returns PiecePOP of the last POP of the pth piece
        // Assumes an end halfedge can be Null
        public PointOnPolyline PieceEnd(PointOnPolyline pop)
        {
            Polyline pl = null;
            int sidx = 0;
            PointOnPolyline res = PointOnPolyline.NullPointOnPolyline;
            for (int i = 0; i < SidePieces.Count; i++)
            {
                // A null last piece ends at the side end. A null piece before it comes from
                // Prepend of a two-point stretch, so it spans one segment of Smooth.
                if (SidePieces[i].IsNull() && i + 1 == SidePieces.Count)
                    break;
                pl = SidePieces[i].IsNull() ? new Polyline(2) { Smooth[sidx], Smooth[sidx + 1] } : PieceSmooth(i);
                // sidx is the first Smooth segment of piece i. (int)Fraction adds 1 when the point
                // sits at fraction 1.0, so a point exactly at a piece end moves to the next piece.
                if (pop.SegmentIndex + (int)pop.Fraction < sidx + pl.Segments.Count)
                {
                    // Example: pieces of 3 and 4 segments. A point at segment 2 fraction 0.5 gives
                    // segment 2 fraction 1.0. A point at segment 2 fraction 1.0 gives segment 6
                    // fraction 1.0.
                    res = new PointOnPolyline(pl.Last(), sidx + pl.Segments.Count - 1, 1.0);
                    break;
                }
                else
                    sidx += pl.Segments.Count;
            }
            // If no piece matched, including when the loop stopped at a null last piece, the
            // result is the end of Smooth.
            if (res.IsNull())
                res = this.Smooth.LastPointOnPolyline();
            return res;
        }
        // Returns a copy of this side traversed in the opposite direction
        public PatchSide CloneReversed()
        {
            // The new side copies only polylines, pieces and skewAngle. Original* fields,
            // ConstraintIndexes and the prefix/suffix counters are left at their constructor
            // defaults.
            PatchSide newPatchSide = new PatchSide(conceptualMesh);

            newPatchSide.Smooth = Smooth.Clone();
            newPatchSide.Nodes = Nodes.Clone();
            newPatchSide.Smooth.Reverse();
            newPatchSide.Nodes.Reverse();
            for (int i = SidePieces.Count - 1; i >= 0; i--)
            {
                HalfEdge he = SidePieces[i];
                he.orient = (byte)(1 - he.orient);
                newPatchSide.SidePieces.Add(he);

            }
            // The skew is copied unchanged, not negated.
            newPatchSide.skewAngle = skewAngle;
            return newPatchSide;
        }

        public void Append(
            IList<Point> smooth,

            IList<Point> nodes, HalfEdge he)
        { Append(smooth, nodes, new List<HalfEdge> { he }); }

        /// <summary>
        /// The appended lines must start at this side's current last point. That point is dropped
        /// and replaced by the first point of the appended line, so the joint appears only once.
        /// </summary>
        public void Append(
            IList<Point> smooth,
            IList<Point> nodes, List<HalfEdge> hes)
        {

            //Smooth and Nodes may become updated
            //so Original gets CLoned
            if (Smooth == OriginalSmooth)
                Smooth = Smooth.Clone();

            // Example: Nodes [a,b,c] appended with [c,d,e] become [a,b,c,d,e], and
            // suffixExtendedCount is 2.
            Smooth.RemoveAt(Smooth.Count - 1);
            Smooth.AddRange(smooth);
            suffixExtendedCount = nodes.Count - 1;


            if (Nodes == OriginalNodes)
                Nodes = Nodes.Clone();

            Nodes.RemoveAt(Nodes.Count - 1);
            Nodes.AddRange(nodes);

            SidePieces.AddRange(hes);
        }

        /// <summary>
        /// With flip, copies of the other side's lines and piece list are reversed first, so the
        /// other side is traversed from its end to its start.
        /// </summary>
        public void Append(PatchSide other, bool flip)
        {
            if (!flip)
                Append(other.Smooth, other.Nodes, other.SidePieces);
            else
            {
                var smooth = new Polyline(other.Smooth);
                smooth.Reverse();
                var nodes = new Polyline(other.Nodes);
                nodes.Reverse();
                var pieces = new List<HalfEdge>(other.SidePieces);
                pieces.Reverse();
                Append(smooth, nodes, pieces);
            }
        }

        /// <summary>
        /// Wraps a single half-edge into a new list, so the caller's data is not taken over.
        /// </summary>
        public void Prepend(Polyline smooth, Polyline nodes, HalfEdge he)
        {
            Prepend(smooth, nodes, new List<HalfEdge> { he });

        }

        /// <summary>
        /// The inserted lines must end at this side's current first point. All but their last point
        /// are inserted, so the joint appears once.
        /// </summary>
        public void Prepend(
            Polyline smooth, 
            Polyline nodes, 
            List<HalfEdge> hes)
        {

            //Smooth and Nodes may become updated
            //so Original gets CLoned
            if (Smooth == OriginalSmooth)
                Smooth = Smooth.Clone();

            // Example: Nodes [c,d] prepended with [a,b,c] become [a,b,c,d], and
            // prefixExtendedCount is 2.
            Smooth.InsertRange(0, smooth,0,smooth.Count-1);
            prefixExtendedCount = nodes.Count - 1;


            if (Nodes == OriginalNodes)
                Nodes = Nodes.Clone();


            Nodes.InsertRange(0, nodes, 0, nodes.Count-1);

            // The hes list passed in is extended and becomes SidePieces, so the caller's list is
            // now owned by this side.
            hes.AddRange(SidePieces);
            SidePieces = hes;
        }

        /// <summary>
        /// Same as the list Prepend, but takes its lines and pieces from another side. With flip,
        /// it reverses copies of them first; the piece list comes from its CloneReversed extension.
        /// </summary>
        public void Prepend(PatchSide other, bool flip)
        {

            //Smooth and Nodes may become updated
            //so Original gets CLoned
            if (Smooth == OriginalSmooth)
                Smooth = Smooth.Clone();

            Polyline smooth = other.Smooth;
            Polyline nodes = other.Nodes;
            List<HalfEdge> hes = other.SidePieces;
            if (flip)
            {
                smooth = new Polyline(smooth);

                nodes = new Polyline(nodes);
                hes = hes.CloneReversed();

                smooth.Reverse();
                nodes.Reverse();
            }

            Smooth.InsertRange(0, smooth, 0, smooth.Count - 1);
            prefixExtendedCount = nodes.Count - 1;


            if (Nodes == OriginalNodes)
                Nodes = Nodes.Clone();


            Nodes.InsertRange(0, nodes, 0, nodes.Count-1);

            // The other side's half-edges are inserted into this side's own list, not taken over.
            SidePieces.InsertRange(0, hes);
        }

        /// <summary>
        /// Removes nodes before nIdxFirst and cuts Smooth at the nearest point to that node,
        /// snapping Smooth's new start onto the node so both lines begin together. Example: 6 nodes
        /// trimmed at 2 leave 4, and prefixTrimmed becomes 2.
        /// </summary>
        public void TrimStart(int nIdxFirst)
        {

            PointOnPolyline pop = this.Smooth.NearestPointOnPolyline(Nodes[nIdxFirst]);
            Smooth = Smooth.SubsectionAfter(pop);
            Smooth[0] = Nodes[nIdxFirst];
            prefixTrimmed = nIdxFirst;

            Nodes = new Polyline(Nodes.GetRange(nIdxFirst, Nodes.Count - nIdxFirst));
            // A single remaining node leaves no span, so Smooth is cut down to match it.
            if (Nodes.Count == 1)
                Smooth.RemoveRange(1);
                
        }

        /// <summary>
        /// Keeps nodes 0..nIdxLast and cuts Smooth just before the nearest point to that node,
        /// snapping its last point onto the node.
        /// </summary>
        public void TrimEnd(int nIdxLast)
        {
            PointOnPolyline pop = this.Smooth.NearestPointOnPolyline(Nodes[nIdxLast]);
            Smooth = Smooth.SubsectionBefore(pop);
            Smooth[Smooth.Count - 1] = Nodes[nIdxLast];
            // Example: 6 nodes with nIdxLast 3 keep 4 nodes, and suffixTrimmed becomes 2.
            suffixTrimmed = Nodes.Count - 1 - nIdxLast;

            Nodes = new Polyline(Nodes.GetRange(0, nIdxLast + 1));
            if (Nodes.Count == 1)
                Smooth.RemoveRange(1);
        }
        /// <summary>
        /// Node queries return the rounded node's position in point. Face queries have no single
        /// point and return NullPoint.
        /// </summary>
        public ConstraintState GetConstraint (double sUnit, bool IsNode, out Point point)
        {
            if (IsNode)
                return GetNodeConstraint(sUnit, out point);
            else { 
                point=Point.NullPoint;
                return GetFaceConstraint(sUnit);
            }


        }
        /// <summary>
        /// sUnit in 0..1 maps onto node indices 0..Count-1 of Nodes, or of OriginalNodes when not
        /// trimmed. The nodes at both ends of a piece are FIXED, and nodes outside the original
        /// pieces are FREE.
        /// </summary>
        public ConstraintState GetNodeConstraint(double sUnit, out Point point, bool sIsTrimmed = true)
        {
            int nodeIndex; 
            if ( sIsTrimmed)
            {
                // Rounds to the nearest node. Example: 11 nodes and sUnit 0.34 give 3.4, so node
                // 3.
                nodeIndex = (int)(0.5 +sUnit * (this.Nodes.Count -1));
                double extra = sUnit* (this.Nodes.Count - 1) - nodeIndex;
                point = Nodes[nodeIndex];
            }
            else
            {
                nodeIndex = (int)(0.5 + sUnit * (OriginalNodes.Count - 1));
                double extra = sUnit * (OriginalNodes.Count - 1) - nodeIndex;
                point = OriginalNodes[nodeIndex];

            }
            int pidx = NodeToPiece(nodeIndex, out var pieceNodeIdx, out var pieceNodeCount, sIsTrimmed);
            if (pidx < 0)
                return ConstraintState.FREE;
            else if (pieceNodeIdx == 0 || pieceNodeIdx + 1 == pieceNodeCount)
                return ConstraintState.FIXED;
            else
                return (ConstraintState)ConstraintIndexes[pidx];

        }
        // Given a node index into either our Side.Nodes or our side.OrginalNodes,
        // find the original piece it lies on and its index within that piece
        private int NodeToPiece(double nodeIndex, out int pieceNodeIdx, out int pieceNodeCount, bool nodeIsTrimmed = true)
        {
            // Returns -1, with both outputs at -1, when the node lies outside the original side or
            // no longer matches it.
            pieceNodeIdx = -1;
            pieceNodeCount = -1;
            if (OriginalNodes == null)
                return -1;
            double odx = nodeIndex; // index in original coordinates
            if (nodeIsTrimmed)
            {
                // Converts to OriginalNodes indexing. Example: prefixExtendedCount 3 and no trim
                // map node 5 to 2. prefixTrimmed 2 and no extension map node 0 to 2.
                odx += prefixTrimmed - prefixExtendedCount;
            }
            //return -1 on "outside"
            if (odx < 0 || odx > OriginalNodes.Count - 1)
                return -1;

            // Checked interior
            if (nodeIsTrimmed)
            {
                // Extended, warped or replaced nodes do not match the original node at the mapped
                // index, so they count as outside.
                if (OriginalNodes[(int)odx] != Nodes[(int)nodeIndex])
                    return -1;
                // A fractional index lies between two nodes, so the following node must match as
                // well.
                if (odx != (int)odx && OriginalNodes[1 + (int)odx] != Nodes[1 + (int)nodeIndex])
                    return -1;
            }

            // First find index into OriginalPieces
            int aggNodeIdx = 0;
            for (int pieceIdx = 0; pieceIdx < OriginalPieces.Count; pieceIdx++)
            {
                HalfEdge piece = OriginalPieces[pieceIdx];
                // Faces without a node string count as two nodes, their endpoints only.
                int cnt = conceptualMesh.FaceNodeString[piece.fIdx]?.Count ?? 2;
                int lastIdx = aggNodeIdx + cnt - 1;
                if (odx <= lastIdx)
                {
                    pieceNodeIdx = (int)(odx - aggNodeIdx);
                    pieceNodeCount = cnt;
                    return pieceIdx;//return piece and index in piece.
                }
                // Neighbouring pieces share their joint node, so the next piece starts at lastIdx,
                // not lastIdx + 1. Example: counts 4 and 3 cover 0..3 and 3..5, so index 3 is the
                // last node of piece 0.
                aggNodeIdx = lastIdx;
            }
            throw new DynamicMeshException("Failed to match quad node with original arc");
        }
        /// <summary>
        /// Uses a fractional node index, so a point between nodes maps to its piece without
        /// rounding. Example: 5 nodes and sUnit 0.3 give 1.2.
        /// </summary>
        public ConstraintState GetFaceConstraint(double sUnit, bool sIsTrimmed = true)
        {
            double nodeIndex;
            if (sIsTrimmed)
            {
                nodeIndex = sUnit * (Nodes.Count - 1);
            }
            else
            {
                nodeIndex = sUnit * (OriginalNodes.Count - 1);
            }
            int pidx = NodeToPiece(nodeIndex, out var pieceNodeIdx, out var pieceNodeCount, sIsTrimmed);
            if (pidx < 0)
                return ConstraintState.FREE;
            else
                return (ConstraintState)ConstraintIndexes[pidx];
        }
        /// <summary>
        /// Registers each original piece's face with its smooth line and rigidity, and stores the
        /// returned index per piece.
        /// </summary>
        public void AddToConstraints(VirtualConstraints Constraints)
        {
            ConstraintIndexes = new List<int>();
            for (int pIdx = 0; pIdx < OriginalPieces.Count; pIdx++)
            {
                // Reads SidePieces by original piece index. This only lines up before extend or
                // trim rewrite SidePieces, which is the order FromConceptualMesh uses.
                int fIdx = SidePieces[pIdx].fIdx;
                int cIdx = Constraints.Add(conceptualMesh.FaceSmoothLine[fIdx], fIdx, conceptualMesh.ArcRigidity(fIdx));
                ConstraintIndexes.Add(cIdx);
            }
        }
    }


}
