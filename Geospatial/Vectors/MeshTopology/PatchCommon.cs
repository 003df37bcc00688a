using Geospatial.Transformers;
using System;
using System.Collections.Generic;
using System.Dynamic;
using System.Linq;
using System.Runtime;
using System.Runtime.Intrinsics.Arm;


// A 'Patch' is a quad-shaped mesh region with 4 sides. 
// This includes enough constraint and parent information to allow
// all the grids to be generated with minimal extra work,
// and the patches to know neighbor information.

namespace Geospatial.Vectors.MeshTopology
{
    /// <summary>
    /// A parametric patch with four sides, used to grid an individual topological patch in a mesh.
    /// </summary>
    public class PatchCommon
    {
        /// <summary>
        /// Read only in the constructor. Changing it affects patches created afterwards, not
        /// existing ones.
        /// </summary>
        public static TransformMethod defaultTransformMethod = TransformMethod.LAPLACIAN;

        public enum TransformMethod
        {
            COONS,
            LAPLACIAN
        }
        public TransformMethod transformMethod;

        public ISpatialTransformer transform;

        public SlidingMesh result;

        public List<PatchSide> Sides
        {
            get
            {
                return _sides;
            }
            private set
            {
                _sides = value;
            }
        }

        /// <summary>
        /// Side indices are fixed: 0 south, 1 east, 2 north, 3 west. Smooth is the contour and
        /// Nodes holds the side's node positions.
        /// </summary>
        public Polyline fSouth { get { return Sides[0].Smooth; } }
        public Polyline fEast { get { return Sides[1].Smooth; } }
        public Polyline fNorth { get { return Sides[2].Smooth; } }
        public Polyline fWest { get { return Sides[3].Smooth; } }

        public Polyline fSouthNodes { get { return Sides[0].Nodes; } }
        public Polyline fEastNodes { get { return Sides[1].Nodes; } }
        public Polyline fNorthNodes { get { return Sides[2].Nodes; } }
        public Polyline fWestNodes { get { return Sides[3].Nodes; } }

        protected List<PatchSide> _sides;

        protected ConceptualMesh cmesh;
        protected int regionIdx;

        /// <summary>
        /// The method that should be used to align contours that are not exactly aligned and have
        /// different node counts at the ends.
        /// </summary>
        public PatchSide.SkewMethod skewMethod = PatchSide.SkewMethod.ExtendSkewedFaces;

        public PatchCommon(ConceptualMesh cmesh, int regionIdx)
        {
            this.cmesh = cmesh;
            this.regionIdx = regionIdx;
            this.transformMethod = defaultTransformMethod;
        }

        /// <summary>
        /// Update the sides of the patch if they are not fixed.
        /// </summary>
        public void SetSides()
        {
            // Constraints are collected only when a result mesh exists to receive them. Otherwise
            // null is passed to side construction.
            var constraints = (result != null) ? new VirtualConstraints() : null;
            GetSides(ref this._sides, constraints, this.skewMethod);
            if (result != null)
            {
                result.constraints = constraints;
            }
        }


        /// <summary>
        /// This gets the sides but does not update this.Sides.  Useful if you just want to look at the sides...
        /// </summary>
        /// <returns></returns>
        public void GetSides(ref List<PatchSide> sides, VirtualConstraints constraints, PatchSide.SkewMethod sidesSkewMethod)
        {
            // The whole list is replaced, not updated in place, so callers holding the old list
            // keep stale sides.
            sides = PatchSide.FromConceptualMesh(cmesh, regionIdx,
                                                   constraints, sidesSkewMethod);
            RotateSides(ref sides);
        }


        /// <summary>
        /// makes sure that the north and south panels are longer than the east/west
        /// </summary>
        protected virtual void RotateSides(ref List<PatchSide> sides)
        {
            // A single rotation is applied when the south+north lengths sum to less than
            // east+west. Example: 10+12 < 15+15 rotates.
            if (sides[0].Smooth.Length + sides[2].Smooth.Length <
                sides[1].Smooth.Length + sides[3].Smooth.Length)
            {
                PatchSide.RotateSidesOnce(sides);
            }
        }

        /// <summary>
        /// Compute the constraint at a given unit point
        /// </summary>
        protected ConstraintState UVToConstraint(List<PatchSide> sides, double u, double v, bool IsNode)
        {
            // Unit coordinates within 1e-10 of 0 or 1 count as lying on that edge, so rounding in
            // the grid's unit coords still reaches the side.
            double epsilon = 1.0e-10;

            ConstraintState cState1;
            ConstraintState cState2;

            Point shortPointX;
            Point shortPointY;

            // Sides run as one loop: south u 0→1, east v 0→1, north u 1→0, west v 1→0. That is why
            // west is queried at 1-v and north at 1-u.
            if (u < epsilon)
            {
                cState1 = sides[3].GetConstraint(1-v, IsNode, out shortPointX);
            }
            else if (u > 1 - epsilon)
            {
                cState1 = sides[1].GetConstraint(v, IsNode, out shortPointX);
            }
            else
            {
                shortPointX = Point.NullPoint;
                cState1 = ConstraintState.FREE;
            }

            if (v < epsilon)
            {
                cState2 = sides[0].GetConstraint(u, IsNode, out shortPointY);
            }
            else if (v > 1 - epsilon)
            {
                cState2 = sides[2].GetConstraint(1 - u, IsNode, out shortPointY);
            }
            else
            {
                shortPointY = Point.NullPoint;
                cState2 = ConstraintState.FREE;
            }

            // Precedence: FIXED from either edge wins. A state at or above FIXED_ANGLE from one
            // edge wins only if the other edge is FREE. Two non-fixed, non-free states at a corner
            // fall through to the exception. The >= tests depend on the declared order of
            // ConstraintState.
            if (cState1 == ConstraintState.FIXED)
            {
                return cState1;
            }
            else if (cState2 == ConstraintState.FIXED)
            {
                return cState2;
            }
            else if ((cState1 >= ConstraintState.FIXED_ANGLE) &&
                        (cState2 == ConstraintState.FREE))
            {
                return cState1;
            }
            else if ((cState2 >= ConstraintState.FIXED_ANGLE) &&
                        (cState1 == ConstraintState.FREE))
            {
                return cState2;
            }
            else if ((cState2 == ConstraintState.FREE) &&
                        (cState1 == ConstraintState.FREE))
            {
                return cState2;
            }
            else
            {
                throw new DynamicMeshException("Quad constraints are corrupted");
            }
        }

        /// <summary>
        /// Compute the constraint at a given unit point
        /// </summary>
        protected ConstraintState UVToConstraint(List<PatchSide> sides, double u, double v, bool IsNode, out Point point)
        {
            double epsilon = 1.0e-10;

            ConstraintState cState1;
            ConstraintState cState2;

            Point shortPoint1;
            Point shortPoint2;

            if (u < epsilon)
            {
                cState1 = sides[3].GetConstraint(1 - v, IsNode, out shortPoint1);
            }
            else if (u > 1 - epsilon)
            {

                cState1 = sides[1].GetConstraint(v, IsNode, out shortPoint1);
            }
            else
            {
                shortPoint1 = Point.NullPoint;
                cState1 = ConstraintState.FREE;
            }

            if (v < epsilon)
            {
                cState2 = sides[0].GetConstraint(u, IsNode, out shortPoint2);
            }
            else if (v > 1 - epsilon)
            {
                cState2 = sides[2].GetConstraint(1 - u, IsNode, out shortPoint2);
            }
            else
            {
                shortPoint2 = Point.NullPoint;
                cState2 = ConstraintState.FREE;
            }

            if (cState1 == ConstraintState.FIXED)
            {
                point = shortPoint1;
                return cState1;
            }
            else if (cState2 == ConstraintState.FIXED)
            {
                point = shortPoint2;
                return cState2;
            }
            else if ((cState1 >= ConstraintState.FIXED_ANGLE) &&
                        (cState2 == ConstraintState.FREE))
            {
                point = shortPoint1;
                return cState1;
            }
            else if ((cState2 >= ConstraintState.FIXED_ANGLE) &&
                        (cState1 == ConstraintState.FREE))
            {
                point = shortPoint2;
                return cState2;
            }
            else if ((cState2 == ConstraintState.FREE) &&
                        (cState1 == ConstraintState.FREE))
            {
                point = Point.NullPoint;
                return cState2;
            }
            else
            {
                throw new DynamicMeshException("Quad constraints are corrupted");
            }
        }

        /// <summary>
        /// Interpolate the constraints along the grid patch.
        /// </summary>
        public void SetConstraints(
        SlidingMesh result,
        List<PatchSide> sides,
        List<Point> unitCoords
        )
        {
            // This node pass must run before the face loop below, which reads NodeConstraints to
            // find FIXED ends.
            for (int nIdx = 0; nIdx < result.NodeCount; nIdx++)
            {
                // Assign the node constraints based on being at the periphery ...
                Point shortPoint;
                result.NodeConstraints[nIdx] = UVToConstraint
                (
                       sides,
                        unitCoords[nIdx].X,
                        unitCoords[nIdx].Y,
                        true,
                        out shortPoint
                );

                // A non-null point means the side supplied the exact position for this constrained
                // node, and it replaces the node's current position.
                if (!shortPoint.IsNull())
                {
                    result.NodePoints[nIdx] = shortPoint;
                }
            }

            //Must set these constraints first so that the face constraints store own
            // virtual constraints. This gets around all topo-data
            // based constraint computing on larger scale constrained boundary quads.

            result.UpdatePointOnPolylineMANY(null);
            // True where a side has collapsed to a single node, as in a three-sided region treated
            // as a quad.
            var oneNodeSides = sides.Select(side => side.Nodes.Count == 1).ToList();

            for (int fIdx = 0; fIdx < result.FaceCount; fIdx++)
            {
                int sideIdx;
                // A face with a negative cell index has a cell on only one side, so it lies on the
                // patch boundary; sideIdx records which slot holds the cell and so fixes the
                // face's orientation.
                if (result.FaceCells[fIdx][1] < 0)
                {
                    //fcol==0
                    sideIdx = 0;
                }
                else if (result.FaceCells[fIdx][0] < 0)
                {
                    //fcol==1
                    sideIdx = 1;
                }
                else
                {
                    sideIdx = -1;
                }
                var nIdx = result.FaceNodes[fIdx];
                Point aNodePoint = unitCoords[nIdx[0]];
                Point bNodePoint = unitCoords[nIdx[1]];
                if (sideIdx >= 0)
                {
                    // On a side collapsed to a single node, every node along that edge maps to one
                    // point. For a fixed end on such an edge, the end's unit coordinate is moved
                    // to 0 or 1 before the midpoint is taken, so UVToConstraint reads the face at
                    // a corner position instead of along the collapsed edge.
                    for (int indexB = 0; indexB < 2; indexB++)
                    {
                        //We are on a periperal face who owns one of it's neighbor points.
                        // Other node should slide to match end role of our current
                        // sides.
                        Point nPoint = indexB == 0 ? aNodePoint : bNodePoint;
                        int nDataIdx = nIdx[indexB];
                        if (result.NodeConstraints[nDataIdx] == ConstraintState.FIXED)
                        {
                            //If we are on a single point node side, we need to make
                            // other nodes slide to meet it's expected role in the corners.
                            if (oneNodeSides[0] && nPoint.Y == 0)
                            {
                                // The choice between 0 and 1 depends on whether this end's index
                                // equals sideIdx, so it follows which side of the face the cell
                                // lies on.
                                if (indexB == sideIdx)
                                {
                                    nPoint.X = 1;
                                }
                                else
                                {
                                    nPoint.X = 0;
                                }
                            }
                            else if (oneNodeSides[2] && nPoint.Y == 1)
                            {
                                if (indexB == sideIdx)
                                {
                                    nPoint.X = 0;
                                }
                                else
                                {
                                    nPoint.X = 1;
                                }
                            }
                            if (oneNodeSides[1] && nPoint.X == 1)
                            {
                                if (indexB == sideIdx)
                                {
                                    nPoint.Y = 1;
                                }
                                else
                                {
                                    nPoint.Y = 0;
                                }
                            }
                            else if (oneNodeSides[3] && nPoint.X == 0)
                            {
                                if (indexB == sideIdx)
                                {
                                    nPoint.Y = 0;
                                }
                                else
                                {
                                    nPoint.Y = 1;
                                }
                            }
                        }
                        if (indexB == 0) { aNodePoint = nPoint; } else { bNodePoint = nPoint; }
                    }
                }

                Point faceUnitPoint = 0.5 * (aNodePoint + bNodePoint);
                result.FaceConstraints[fIdx] = UVToConstraint(
                                sides, faceUnitPoint.X, faceUnitPoint.Y, false
                            );
            }
        }

        /// <summary>
        /// Set the target lengths for elements in the result quad mesh
        /// based on local patch size.
        /// </summary>
        public void SetTargetLengths(SlidingMesh result,
                                                List<Point> unitNodePoints,
                                                ISpatialTransformer localTransform,
                                                List<PatchSide> sides)
        {
            PrecomputeContourLength(localTransform, sides,
                                    out double[] XContourLength, out double[] YContourLength);

            for (int fIdx = 0; fIdx < result.FaceCount; fIdx++)
            {
                var unitA = unitNodePoints[result.FaceNodes[fIdx][0]];
                var unitB = unitNodePoints[result.FaceNodes[fIdx][1]];
                SetTargetLengthLocalPatchSize(result, fIdx, unitA, unitB, XContourLength, YContourLength);
            }
        }

        public void SetTargetLengthLocalPatchSize(SlidingMesh mesh, int fIdx, Point unitA, Point unitB,
                                                double[] XContourLength, double[] YContourLength)
        {
            Point unitAverage = 0.5 * (unitA + unitB);

            double yContourLength = GetContourLength(unitAverage.Y, YContourLength);
            double xContourLength = GetContourLength(unitAverage.X, XContourLength);

            // The u extent of a face scales by the length of the constant-v contour at its
            // midpoint, and the v extent by the constant-u contour. Example: yContourLength 20
            // with du 0.1 gives 2, xContourLength 10 with dv 0.3 gives 3, so the target is
            // sqrt(4+9) ≈ 3.61.
            double x_distance = yContourLength * Math.Abs(unitA.X - unitB.X);
            double y_distance = xContourLength * Math.Abs(unitA.Y - unitB.Y);
            mesh.FaceTargetLength[fIdx] = (float)Math.Sqrt(x_distance * x_distance + y_distance * y_distance);
        }

        // private method to compute contour length at a sampled grid of points in the unit square
        // sets XContourLength and YContourLength arrays
        private void PrecomputeContourLength(ISpatialTransformer localTransform,
                                            List<PatchSide> sides,
                                             out double[] XContourLength,
                                             out double[] YContourLength)

        {
            // Get approximate size of XContourLength and YContourLength arrays
            int nX = (int)(0.5 * (fSouthNodes.Count + fNorthNodes.Count));
            // Array sizes are the mean node counts of the opposite side pair, truncated. Counts of
            // 4 and 7 give 5.
            int nY = (int)(0.5 * (fEastNodes.Count + fWestNodes.Count));

            // Allocate arrays
            XContourLength = new double[nX];
            YContourLength = new double[nY];

            // Fill arrays
            for (int i = 0; i < nX; i++)
            {
                // Passing y = -1 selects the fixed-x contour. With nX = 5 the samples sit at x =
                // 0, 0.25, 0.5, 0.75, 1.
                XContourLength[i] = ContourLength(localTransform, sides, i / (nX - 1.0), -1);
            }

            for (int j = 0; j < nY; j++)
            {
                YContourLength[j] = ContourLength(localTransform, sides, -1, j / (nY - 1.0));
            }
        }

        // private method that looks up a value in a 1D array computed
        // by PrecomputeContourLength
        private double GetContourLength(double coord, double[] contourLength)
        {
            // Scale to index coordinates
            double index = coord * (contourLength.Length - 1.0);

            // Linear interpolation between samples. With 5 samples and coord 0.6, index is 2.4, so
            // the result is 0.6·c[2] + 0.4·c[3]. At coord 1, i1 is clamped so the last sample is
            // read without overrun.
            int i0 = (int)index;
            int i1 = Math.Min(i0 + 1, contourLength.Length - 1);
            double fraction = index - i0;

            return (1 - fraction) * contourLength[i0] + fraction * contourLength[i1];
        }

        // private method to compute the length of a contour  either a square with fixed x coord (x != -1)
        // or a square with fixed y coord (y != -1). This evaluates the surface metric on the localTransform
        private double ContourLength(ISpatialTransformer localTransform, List<PatchSide> sides, double x = -1, double y = -1)
        {
            int n;
            Point[] testPoints;

            if (x >= 0)
            {
                n = (int)(0.5 * (sides[1].Nodes.Count + sides[3].Nodes.Count));
                // At least two test points, so n - 1 is never zero and the contour has one segment
                // or more. East and west counts of 5 and 7 give n = 6, v = 0, 0.2, …, 1.
                n = Math.Max(n, 2);
                testPoints = new Point[n];
                for (int i = 0; i < n; i++)
                {
                    double v = i / (n - 1.0);
                    testPoints[i] = new Point(x, v);
                }
            }
            else if (y >= 0)
            {
                n = (int)(0.5 * (sides[0].Nodes.Count + sides[2].Nodes.Count));
                n = Math.Max(n, 2);
                testPoints = new Point[n];
                for (int i = 0; i < n; i++)
                {
                    double u = i / (n - 1.0);
                    testPoints[i] = new Point(u, y);
                }
            }
            else
            {
                // Exactly one of x or y must be non-negative. When both are, x takes priority.
                throw new Exception("ContourLength requires x or y");
            }
            var transformedPoints = new Point[n];
            localTransform.Transform(testPoints, transformedPoints);
            double length = 0;
            for (int i = 0; i < n - 1; i++)
            {
                length += transformedPoints[i].DistanceTo(transformedPoints[i + 1]);
            }
            return length;

        }

        /// <summary>
        /// Set the target lengths for elements in the result quad mesh
        /// from the side node spacing...
        /// </summary>
        public void SetTargetLength(SlidingMesh mesh, int fIdx, Point unitA, Point unitB)
        {
            Point unitAverage = 0.5 * (unitA + unitB);
            // The absolute components of the unit direction weight the two targets, so an
            // axis-aligned face takes the X or Y target alone.
            Vector unitVec = (unitB - unitA).UnitVector();
            double x = Math.Abs(unitVec.DeltaX);
            double y = Math.Abs(unitVec.DeltaY);
            mesh.FaceTargetLength[fIdx] = (float)(
                            x * TargetXLengthAtUnitCoords(unitAverage)
                            + y * TargetYLengthAtUnitCoords(unitAverage)
                            );
        }

        public float TargetXLengthAtUnitCoords(Point locUnit)
        {
            int iNorth = fNorthNodes.PointAtFraction(1 - locUnit.X).SegmentIndex;
            int iSouth = fSouthNodes.PointAtFraction(locUnit.X).SegmentIndex;
            double xNorth = fNorthNodes.Segments[iNorth].Length;
            double xSouth = fSouthNodes.Segments[iSouth].Length;
            // Geometric blend of the north and south segment lengths across v. With xNorth 4,
            // xSouth 1 and Y 0.5 the result is 2. North is sampled at 1 - X because it runs from u
            // = 1 to u = 0.
            return (float)(Math.Pow(xNorth, locUnit.Y)
                            * Math.Pow(xSouth, 1 - locUnit.Y)
                         );
        }

        public float TargetYLengthAtUnitCoords(Point locUnit)
        {
            int iWest = fWestNodes.PointAtFraction(1 - locUnit.Y).SegmentIndex;
            int iEast = fEastNodes.PointAtFraction(locUnit.Y).SegmentIndex;
            double yWest = fWestNodes.Segments[iWest].Length;
            double yEast = fEastNodes.Segments[iEast].Length;
            // Same geometric blend across u for east and west. West is sampled at 1 - Y because it
            // runs from v = 1 to v = 0.
            return (float)(Math.Pow(yEast, locUnit.X)
                            * Math.Pow(yWest, 1 - locUnit.X)
                         );
        }

        /// <summary>
        /// Create a coons patch based on the sides of the patch...
        /// </summary>
        private UnitCoonsPatch SidesToNodeCoons(ISpatialTransformer xform, List<PatchSide> Sides)
        {
            var contours = new Polyline[4];
            var nodes = new Polyline[4];
            for (int i = 0; i < 4; i++)
            {
                // Side polylines are mapped back through xform, so the patch is built in xform's
                // input space rather than on the surface.
                var transformedPoints = xform.ReverseTransform(Sides[i].Smooth.GetPointBufferUnsafe());
                contours[i] = Polyline.CreateWithBuffer(transformedPoints, null, null);

                transformedPoints = xform.ReverseTransform(Sides[i].Nodes.GetPointBufferUnsafe());
                nodes[i] = Polyline.CreateWithBuffer(transformedPoints, null, null);

                if (i > 0)
                {
                    //connect at start...
                    contours[i][0] = contours[i - 1].Last();
                    // After the reverse mapping, neighbouring ends may not coincide exactly. Each
                    // side's start is overwritten with the previous side's end so the four curves
                    // meet at shared corners.
                    nodes[i][0] = nodes[i - 1].Last();
                }
            }

            //This is to make sure the last point connects the start and end...
            contours[0][0] = contours[3].Last();
            // This closes the loop by tying south's start to west's end.
            nodes[0][0] = nodes[3].Last();

            var unitCoons = new UnitCoonsPatch(contours[0], contours[1], contours[2], contours[3],
                                    nodes[0], nodes[1], nodes[2], nodes[3]);

            return unitCoons;
        }

        /// <summary>
        /// Create the transform from the four sides. Must be called after SetSides()
        /// </summary>
        /// <returns></returns>
        public ISpatialTransformer CreateTransform()
        {
            // Reads Sides, so SetSides must already have populated them.
            if (transformMethod == TransformMethod.COONS)
            {
                return new UnitCoonsPatch(fSouth, fEast, fNorth, fWest,
                                          fSouthNodes, fEastNodes, fNorthNodes, fWestNodes);
            }
            else if (transformMethod == TransformMethod.LAPLACIAN)

            {
                // nodeQuad is built from the reverse-mapped sides, so its output lies in
                // quadTransformer's input space. The two are listed in that order.
                QuadTransformLaplacian quadTransformer = cmesh.GetQuadTransform(regionIdx, this.Sides, null);
                UnitCoonsPatch nodeQuad = SidesToNodeCoons(quadTransformer, Sides);
                var localTransform = new MultiTransformer(
                    [
                    nodeQuad,
                    quadTransformer
                    ]);
                return localTransform;
            }
            else
            {
                throw new NotImplementedException();
            }
        }





    }
}
