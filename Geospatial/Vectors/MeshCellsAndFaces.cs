/*
 * Defines the records a mesh is built from and their binary form. A Cell lists the faces around it
 * counter-clockwise, a Face names the two cells it separates and the two face points it runs
 * between, and a FacePoint lists the faces that meet at it, so each index leads into the next
 * array. Face's accessors translate between the two cells' views of the same face. Each Stream
 * pair writes and reads the same field sequence, so a reader must follow its writer exactly.
 * FaceVelocityCoef sums face normals into a 2x2 matrix, and Complete rescales it so that Compute
 * applies its inverse.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Runtime.CompilerServices;


using Utility;
using Utility.Systems;

namespace Geospatial.Vectors
{
    [System.Diagnostics.DebuggerDisplay("({Point.X}, {Point.Y})")]
    public struct Cell
    {
        public Point Point;                    // the location of the cell
        public IList<int> Faces;               // faces that surround the cell, in counter-clockwise order

        /// <summary>
        /// Faces stays null until assigned, since both constructors leave it so;
        /// ComputeCellPolygonAreas relies on this to give such cells an area of 0.
        /// </summary>
        public bool IsInitialized => Faces != null;


        public Cell(Point center)
        {
            this.Point = center;
            this.Faces = null;
        }

        public Cell(double x, double y)
        {
            this.Point = new Point(x, y);
            this.Faces = null;
        }


        /// <summary>
        /// Returns the Face index of the next face to the CCW of the provided face index.
        /// </summary>
        public int NextCCWFaceByGlobalIndex(int face)
        {
            // IndexOf turns the global face index into a slot, and stepping one slot on and
            // wrapping past the end gives the neighbour. With Faces {7, 3, 9} and face 9, slot 2 +
            // 1 = 3 equals Count, so slot 0 is used and face 7 is returned.
            int rtn = Faces.IndexOf(face) + 1;

            if (rtn == Faces.Count) { rtn = 0; }

            return Faces[rtn];
        }


        /// <summary>
        /// Takes a slot in Faces rather than a face index, but still returns the global face index
        /// held in the next slot.
        /// </summary>
        public int NextCCWFaceByLocalIndex(int face)
        {
            int rtn = face + 1;

            if (rtn == Faces.Count) { rtn = 0; }

            return Faces[rtn];
        }


        public int NextCWFaceByGlobalIndex(int face)
        {
            // Stepping back wraps from slot 0 to the last slot: with Faces {7, 3, 9} and face 7
            // the result is 9.
            int rtn = Faces.IndexOf(face) - 1;

            if (rtn == -1) { rtn = Faces.Count - 1; }

            return Faces[rtn];
        }


        public int NextCWFaceByLocalIndex(int face)
        {
            int rtn = face - 1;

            if (rtn == -1) { rtn = Faces.Count - 1; }

            return Faces[rtn];
        }


        /// <summary>
        /// Writes the cell count, then for each cell its X, its Y, the minimum elevation at the
        /// same index of minElevs and its face list. minElevs needs at least as many entries as
        /// there are cells.
        /// </summary>
        public static void Stream(BinaryWriter bw, IList<Cell> cells, float[] minElevs)
        {
            bw.Write(cells.Count);

            for (int i = 0; i < cells.Count; i++)
            {
                Cell cell = cells[i];

                bw.Write(cell.Point.X);
                bw.Write(cell.Point.Y);
                bw.Write(minElevs[i]);

                // An int[] face list is written as it is; any other IList is first copied to an
                // array.
                if (cell.Faces is int[] arr) { Pipe.WriteArray(bw, arr); }
                else                         { Pipe.WriteArray(bw, cell.Faces.ToArray()); }
            }
        }


        /// <summary>
        /// Reads the layout the writer above produces, in the same order. The face lists come back
        /// as int[], so writing them out again needs no copy.
        /// </summary>
        public static Cell[] Stream(BinaryReader br, out float[] cellMinElevs)
        {
            int ct = br.ReadInt32();

            Cell[] cells = new Cell[ct];
            cellMinElevs = new float[ct];

            if (ct == 0) { return cells; }

            for (int iC = 0; iC < ct; iC++)
            {
                Cell cell = new Cell();

                double x = br.ReadDouble();
                double y = br.ReadDouble();
                float minElev = br.ReadSingle();
                int[] fp = Pipe.ReadArray<int>(br);

                cell.Point = new Point(x, y);
                cellMinElevs[iC] = minElev;
                cell.Faces = fp;
                cells[iC] = cell;
            }

            return cells;
        }
    }


    /// <summary>
    /// This class represents a face between two cells, bounded by two facepoints. 
    /// Cell faces are identified by a unique integer (the index in the face array).
    /// The default value for a cell or facepoint index is -1.
    /// </summary>
    [System.Diagnostics.DebuggerDisplay("(Cell: {cellA}->{cellB}, FacePoint: {fpA}->{fpB})")]
    public class Face
    {
        /// <summary>
        /// Marks a null face: NullFace sets both cells to it and IsNull checks both, which keeps it
        /// apart from the -1 used for a missing cell or face point.
        /// </summary>
        private const int NullIndex = int.MinValue;
        public int fpB;
        public int fpA;
        /// <summary>
        /// Points the face bends through between fpA and fpB. Both constructors leave this null,
        /// while Stream(BinaryReader) always fills a list.
        /// </summary>
        public List<Point> InternalPoints;
        public int cellA;
        public int cellB;
        /// <summary>
        /// Neither constructor sets this, so it is 0 until it is assigned or streamed in.
        /// </summary>
        public float MinimumElevation;

        public static Face NullFace() => new Face(NullIndex, NullIndex);


        public Face() 
        {
            this.fpA = -1;
            this.fpB = -1;
            this.InternalPoints = null;
            this.cellA = -1;
            this.cellB = -1;
        }


        /// <summary>
        /// Constructor.
        /// </summary>
        public Face(int cellA, int cellB)
        {
            this.cellA = cellA;
            this.cellB = cellB;
            this.InternalPoints = null;
            this.fpA = -1;
            this.fpB = -1;
        }


        /// <summary>
        /// From cellA's side the face runs fpA to fpB, and from cellB's side fpB to fpA, so the
        /// next point is fpB for cellA and fpA for cellB. GetFPPrev gives the other end, and
        /// Mesh.GetLocalNodeValues reads it to pair each face with the point before it.
        /// </summary>
        public int GetFPNext(int cellIdx)
        {
            if (cellA == cellIdx) { return fpB; }
            if (cellB == cellIdx) { return fpA; }

            throw new ArgumentException($"Err: Cell Index '{cellIdx}' is not a member of this face.");
        }


        public int GetFPPrev(int cellIdx)
        {
            if (cellA == cellIdx) { return fpA; }
            if (cellB == cellIdx) { return fpB; }

            throw new ArgumentException($"Err: Cell Index '{cellIdx}' is not a member of this face.");
        }


        /// <summary>
        /// The setters follow the same orientation as GetFPPrev and GetFPNext, so setting cellB's
        /// previous point writes fpB.
        /// </summary>
        public void SetFPPrev(int cellIdx, int setTo)
        {
            if (cellA == cellIdx) { fpA = setTo; return; }
            if (cellB == cellIdx) { fpB = setTo; return; }

            throw new ArgumentException($"Err: Cell Index '{cellIdx}' is not a member of this face.");
        }


        public void SetFPNext(int cellIdx, int setTo)
        {
            if (cellA == cellIdx) { fpB = setTo; return; }
            if (cellB == cellIdx) { fpA = setTo; return; }

            throw new ArgumentException($"Err: Cell Index '{cellIdx}' is not a member of this face.");
        }


        /// <summary>
        /// When the far side holds -1, as a face built with the default constructor does, -1 is
        /// returned; Mesh.Floodfill skips it through its other &lt; 0 test.
        /// </summary>
        public int OtherCell(int cellIdx)
        {
            if (cellA == cellIdx) { return cellB; }
            if (cellB == cellIdx) { return cellA; }

            throw new ArgumentException($"Err: Cell Index '{cellIdx}' is not a member of this face.");
        }


        public bool IsEitherCell(int cellIdx)
        {
            if (cellA == cellIdx) { return true; }
            if (cellB == cellIdx) { return true; }

            return false;
        }


        /// <summary>
        /// Returns the far end of the face from the given face point and throws when the point is
        /// neither end.
        /// </summary>
        public int OtherFacepoint(int fpIdx)
        {
            if (fpA == fpIdx) { return fpB; }
            if (fpB == fpIdx) { return fpA; }

            throw new ArgumentException($"Err: Cell Index '{fpIdx}' is not a member of this face.");
        }


        /// <summary>
        /// cellA is checked first, so when the faces share both cells, cellA is returned; the
        /// result is -1 when they share none.
        /// </summary>
        public int CommonCell(Face otherFace)
        {
            if (this.cellA == otherFace.cellA || this.cellA == otherFace.cellB) { return this.cellA; }
            if (this.cellB == otherFace.cellB || this.cellB == otherFace.cellA) { return this.cellB; }

            return -1;
        }


        public bool IsNull()
        {
            return cellA == NullIndex && cellB == NullIndex;
        }


        /// <summary>
        /// For each face, writes cellA, cellB, fpA, fpB, MinimumElevation and then the internal
        /// points; Stream(BinaryReader) reads them back in exactly this order.
        /// </summary>
        public static void Stream(BinaryWriter bw, IList<Face> fps)
        {
            bw.Write(fps.Count);
            for (int i = 0; i <= fps.Count - 1; i++)
            {
                Face fc = fps[i];

                bw.Write(fc.cellA);
                bw.Write(fc.cellB);
                bw.Write(fc.fpA);
                bw.Write(fc.fpB);
                bw.Write(fc.MinimumElevation);
                PointCollection.Stream(bw, fc.InternalPoints);
            }
        }


        public static Face[] Stream(BinaryReader br)
        {
            int ct = br.ReadInt32();
            Face[] fps = new Face[ct];

            if (ct == 0) { return fps; }

            for (int i = 0; i < ct; i++)
            {
                Face fc = new Face();
                fc.cellA = br.ReadInt32();
                fc.cellB = br.ReadInt32();
                fc.fpA = br.ReadInt32();
                fc.fpB = br.ReadInt32();
                fc.MinimumElevation = br.ReadSingle();
                // StreamIn fills a fresh list, so a face that has been read always has a non-null
                // InternalPoints.
                fc.InternalPoints = new List<Point>();
                PointCollection.StreamIn(br, fc.InternalPoints);
                fps[i] = fc;
            }

            return fps;
        }
    }


    /// <summary>
    /// Groups a face with its mesh, its index and a polyline; the debugger shows it through the
    /// face's ToString.
    /// </summary>
    [System.Diagnostics.DebuggerDisplay("{DebuggerDisplay()}")]
    public class DiagnosticFace
    {
        public Mesh Mesh;
        public Face Face;
        public int Index;
        public Polyline Polyline;

        public DiagnosticFace(Mesh m, Face f, int idx, Polyline pl)
        {
            this.Mesh = m;
            this.Face = f;
            this.Index = idx;
            this.Polyline = pl;
        }

        public string DebuggerDisplay() { return Face.ToString(); }
    }


    public struct FaceAroundFacePoint
    {
        // an index into the face array.
        public int faceIndex;

        // -1 if segment is reverse of line direction
        // 1 if segment is in same direction as line
        // for reconstructing the contour edge mesh,
        // segments must be facing the same way when they
        // are added to the output as trilaterals.
        public int faceOrientation; 

        // you can't store angles from the face point to the two
        // other points, because you don't know what direction they really
        // are on the mesh.
        public double bearing;

        // if the loop immediately preceding this one did not loop back into itself, then
        // it's a perimeter, and should be treated differently when the trilateral mesh is constructed.
        public bool isPerimeter;

        public FaceAroundFacePoint(int faceIndex, int faceOrientation, double bearing, bool isPerimeter)
        {
            this.faceIndex = faceIndex;
            this.faceOrientation = faceOrientation;
            this.bearing = bearing;
            this.isPerimeter = isPerimeter;
        }


        /// <summary>
        /// Orders items by bearing for use as a sort comparison: smaller bearings come first, and
        /// equal bearings give 0.
        /// </summary>
        public static int CompareBearings(FaceAroundFacePoint a, FaceAroundFacePoint b)
        {
            if (a.bearing < b.bearing) { return -1; }
            if (a.bearing == b.bearing) { return 0; }
            return 1;
        }
    }



    /// <summary>
    /// A facepoint of a 2D SRH mesh.
    /// </summary>
    [System.Diagnostics.DebuggerDisplay("({Point.X}, {Point.Y})")]
    public struct FacePoint
    {
        public Point Point;                 // the location of the point in the 2D model
        public IList<int> Faces;            // a list of connected faces


        /// <summary>
        /// A face point located at Point.NullPoint with no faces; IsNull tests a face point against
        /// it by location alone.
        /// </summary>
        public static FacePoint NullFacePoint = new FacePoint(Point.NullPoint);


        public FacePoint(Point pt)
        {
            this.Point = pt;
            this.Faces = null;
        }


        public FacePoint(double x, double y)
        {
            this.Point = new Point(x, y);
            this.Faces = null;
        }


        /// <summary>
        /// Unlike Cell's methods, these take and return slots in Faces: with three faces, slot 2
        /// goes CCW to 0 and slot 0 goes CW to 2.
        /// </summary>
        public int CCWFaceByLocalIndex(int fi)
        {
            return fi == Faces.Count - 1 ? 0 : fi + 1;
        }


        public int CWFaceByLocalIndex(int fi)
        {
            return fi > 0 ? fi - 1 : Faces.Count - 1;
        }


        /// <summary>
        /// Throws when the face does not meet this point, then wraps like Cell's methods and
        /// returns a global face index.
        /// </summary>
        public int CCWFaceByGlobalIndex(int face)
        {
            int fLoc = Faces.IndexOf(face);
            if (fLoc == -1) { throw new ArgumentException("This face does not belong to this Face-point."); }

            int rtn = fLoc + 1;
            if (rtn == Faces.Count) { rtn = 0; }

            return Faces[rtn];
        }


        public int CWFaceByGlobalIndex(int face)
        {
            int fLoc = Faces.IndexOf(face);
            if (fLoc == -1) { throw new ArgumentException("This face does not belong to this Face-point."); }

            int rtn = fLoc - 1;
            if (rtn == -1) { rtn = Faces.Count - 1; }

            return Faces[rtn];
        }


        public bool IsNull()
        {
            return this.Point == Point.NullPoint;
        }


        /// <summary>
        /// Writes the count, then for each point its X, its Y and its face array; an int[] list is
        /// written directly.
        /// </summary>
        public static void Stream(BinaryWriter bw, IList<FacePoint> fps)
        {
            bw.Write(fps.Count);
            for (int i = 0; i <= fps.Count - 1; i++)
            {
                FacePoint fp = fps[i];

                bw.Write(fp.Point.X);
                bw.Write(fp.Point.Y);

                if (fp.Faces is int[] arr)
                {
                    Pipe.WriteArray(bw, arr);
                }
                else
                {
                    Pipe.WriteArray(bw, fp.Faces.ToArray());
                }
            }
        }


        /// <summary>
        /// Reads the count, then X, Y and the face array for each point, in the order the writer
        /// uses.
        /// </summary>
        public static FacePoint[] Stream(BinaryReader br)
        {
            int ct = br.ReadInt32();
            FacePoint[] fps = new FacePoint[ct];

            if (ct == 0) { return fps; }

            for (int i = 0; i <= ct - 1; i++)
            {
                FacePoint fp = new FacePoint();
                double x = br.ReadDouble();
                double y = br.ReadDouble();
                int[] faces = Pipe.ReadArray<int>(br);

                fp.Point = new Point(x, y);
                fp.Faces = faces;
                fps[i] = fp;
            }

            return fps;
        }
    }


    [System.Diagnostics.DebuggerDisplay("Count = {Velocity.Count}, ({Velocity(0).X}, {Velocity(0).Y})")]
    public struct FacePointVels
    {
        public Vector[] Velocity;    // vector that represents the velocity


        public FacePointVels(Vector[] vel)
        {
            this.Velocity = vel;
        }

        /// <summary>Holds a copy of the given velocities.</summary>
        public FacePointVels(Memory<Vector> vel) : this(vel.ToArray()) { }


        /// <summary>
        /// The result holds a new array, so assigning into one copy's array leaves the other's
        /// unchanged.
        /// </summary>
        public FacePointVels Copy()
        {
            return new FacePointVels(this.Velocity.ToArray());
        }
    }


    [System.Diagnostics.DebuggerDisplay("{DebuggerString}")]
    public struct FaceValues
    {
        /// <summary>
        /// Marks a dry or missing side (the -9999 no-data value the mesh computations use).
        /// </summary>
        public const double InvalidValue = -9999d;

        public float ValueA;
        public float ValueB;
        public HydraulicConnection HydraulicConnection;


        /// <summary>
        /// Only None and Levee count as disconnected; any other HydraulicConnection value is
        /// connected.
        /// </summary>
        public bool IsHydraulicallyConnected
        {
            get
            {
                if (this.HydraulicConnection == HydraulicConnection.None) { return false; }
                if (this.HydraulicConnection == HydraulicConnection.Levee) { return false; }

                return true;
            }
        }


        /// <summary>
        /// A connected face shows ValueA alone; a disconnected one shows both sides.
        /// </summary>
        private string DebuggerString
        {
            get
            {
                if (IsHydraulicallyConnected) { return $"{ValueA}"; }
                return $"Disc: {ValueA} / {ValueB}";
            }
        }
    }


    [System.Diagnostics.DebuggerDisplay("({A11}, {A12}, {A22})")]
    public struct FaceVelocityCoef
    {
        /// <summary>
        /// After the Add calls, A11, A22 and A12 hold the sums of nx², ny² and nx·ny over the
        /// normals added. After Complete, they are those sums divided by the determinant.
        /// </summary>
        public double A11;    // terms of the coefficient matrix
        public double A22;
        public double A12;

        /// <summary>
        /// Counts the normals added, weighted or not; Complete uses it only when the matrix is
        /// singular.
        /// </summary>
        private int _ct;

        public void AddFaceNormal(Vector norm)
        {
            this.A11 += norm.X * norm.X;
            this.A22 += norm.Y * norm.Y;
            this.A12 += norm.X * norm.Y;
            _ct += 1;
        }


        /// <summary>
        /// Each product is scaled by wK, so a normal with weight 2 adds as much to the sums as
        /// adding it twice would, while _ct still rises by one.
        /// </summary>
        public void AddWeightedFaceNormal(Vector norm, float wK)
        {
            this.A11 += norm.X * norm.X * wK;
            this.A22 += norm.Y * norm.Y * wK;
            this.A12 += norm.X * norm.Y * wK;
            _ct += 1;
        }


        /// <summary>
        /// Example: normals (1,0) and (0,1) give A11 = 1, A22 = 1, A12 = 0 and det = 1, so the
        /// terms stay as they are. A singular matrix, such as the one from a single normal (1,0),
        /// is replaced by a diagonal of 1/_ct; with no normals at all it throws.
        /// </summary>
        public void Complete()
        {
            double det = this.A11 * this.A22 - this.A12 * this.A12;
            if (det == 0)
            {
                if (_ct == 0) { throw new Exception("No inputs for the coefficient matrix"); }
                this.A11 = 1.0 / _ct;
                this.A12 = 0d;
                this.A22 = 1.0 / _ct;

                return;
            }
            double factor = 1.0 / det;
            this.A11 = this.A11 * factor;
            this.A22 = this.A22 * factor;
            this.A12 = this.A12 * factor;

            return;
        }


        /// <summary>
        /// Multiplies (B1, B2) by [A22, -A12; -A12, A11], which is the inverse of the summed matrix
        /// only once Complete has divided in the determinant, so Complete must run first. In the
        /// example above, Compute(3, 4) returns (3, 4).
        /// </summary>
        public Vector Compute(float B1, float B2)
        {
            double X = (this.A22 * B1) - (this.A12 * B2);
            double Y = (-this.A12 * B1) + (this.A11 * B2);

            return new Vector(X, Y);
        }


        /// <summary>
        /// The same solve, for double inputs.
        /// </summary>
        public Vector Compute(double B1, double B2)
        {
            double X = this.A22 * B1 - this.A12 * B2;
            double Y = -this.A12 * B1 + this.A11 * B2;

            return new Vector(X, Y);
        }
    }
}
