using System;
using System.Collections.Generic;
using Utility;

namespace Geospatial.Vectors {
    /// <summary>
    /// The per-mesh geometry arrays that the hydraulic computer caches, and the cell walks the
    /// property tables and time-series inputs make.
    /// </summary>
    public partial class Mesh {
        private Meshes.HydraulicMeshComputer _metadataCache;
        private readonly object _metadataCacheLock = new object();

        /// <summary>The hydraulic computer of this mesh, built once on first use.</summary>
        public Meshes.HydraulicMeshComputer MetadataCache =>
            LazyThreadsafe<Meshes.HydraulicMeshComputer>.AllocateOnce(ref _metadataCache, _metadataCacheLock, () => new Meshes.HydraulicMeshComputer(this));

        /// <summary>The nodes of the mesh are its face points.</summary>
        public int NodeCount => FacePointCount;

        /// <summary>1 / straight length of each face; a zero-length face gives infinity.</summary>
        public double[] ComputeFaceInvertLengths() {
            var retn = new double[FaceCount];
            for (int f = 0; f < retn.Length; f++)
                retn[f] = 1.0 / FaceSimpleLength(f);
            return retn;
        }

        /// <summary>Area of each cell's full polygon (face internal points included); 0 for a cell without faces.</summary>
        public double[] ComputeCellPolygonAreas() {
            var retn = new double[CellCount];
            for (int c = 0; c < retn.Length; c++)
                retn[c] = Cells[c].IsInitialized && Cells[c].Faces.Count > 0 ? CellPolygonArea(c) : 0;
            return retn;
        }

        /// <summary>1 / polygon area of each cell; a zero area gives infinity.</summary>
        public double[] ComputeCellPolygonAreaInv() {
            var areas = ComputeCellPolygonAreas();
            for (int c = 0; c < areas.Length; c++)
                areas[c] = 1.0 / areas[c];
            return areas;
        }

        /// <summary>Area of the polygon through each cell's face points only.</summary>
        public double[] ComputeCellSimpleAreas() {
            var retn = new double[CellCount];
            for (int c = 0; c < retn.Length; c++)
                retn[c] = CellSimpleArea(c);
            return retn;
        }

        /// <summary>
        /// Unit normal of each face, to the right of fpA to fpB (from cellA toward cellB), the
        /// direction face-normal velocities are measured in.
        /// </summary>
        public Vector[] ComputeFaceNormals() {
            var retn = new Vector[FaceCount];
            for (int f = 0; f < retn.Length; f++) {
                Vector p = FaceSegment(f).PerpendicularUnitVector();
                retn[f] = new Vector(-p.X, -p.Y);
            }
            return retn;
        }

        /// <summary>
        /// Spreads from seedCell across every face for which canCrossFace is true, calling visitCell
        /// once for each cell reached. The seed itself is visited only with includeSeedCell.
        /// </summary>
        public void Floodfill(int seedCell, Func<int, bool> canCrossFace, Action<int> visitCell, bool includeSeedCell = false) {
            var seen = new bool[CellCount];
            var queue = new Queue<int>();
            seen[seedCell] = true;
            queue.Enqueue(seedCell);
            if (includeSeedCell) visitCell(seedCell);
            while (queue.Count > 0) {
                int c = queue.Dequeue();
                foreach (int f in Cells[c].Faces) {
                    int other = Faces[f].OtherCell(c);
                    if (other < 0 || other >= seen.Length || seen[other] || !canCrossFace(f)) continue;
                    seen[other] = true;
                    visitCell(other);
                    queue.Enqueue(other);
                }
            }
        }

        /// <summary>
        /// The given cells, in their order, followed by every other cell on a face around one of
        /// their face points, each once.
        /// </summary>
        public IEnumerable<int> GetOneRingCells(Memory<int> cells) {
            var result = new List<int>();
            var seen = new HashSet<int>();
            foreach (int c in cells.Span)
                if (seen.Add(c)) result.Add(c);
            int given = result.Count;
            for (int i = 0; i < given; i++) {
                foreach (int fp in CellFacePoints(result[i])) {
                    foreach (int f in FacePoints[fp].Faces) {
                        Face face = Faces[f];
                        if (face.cellA >= 0 && seen.Add(face.cellA)) result.Add(face.cellA);
                        if (face.cellB >= 0 && seen.Add(face.cellB)) result.Add(face.cellB);
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// The values at the cell's face points in the cell's face order: slot i holds the value
        /// at the face point before face i.
        /// </summary>
        public T[] GetLocalNodeValues<T>(int cIdx, T[] nodeValues) {
            var faces = Cells[cIdx].Faces;
            var retn = new T[faces.Count];
            for (int i = 0; i < retn.Length; i++)
                retn[i] = nodeValues[Faces[faces[i]].GetFPPrev(cIdx)];
            return retn;
        }

        /// <summary>
        /// As <see cref="GetLocalNodeValues{T}(int, T[])"/> for face points that hold one value
        /// per face around them: slot i takes the value the face point keeps for face i.
        /// </summary>
        public T[] GetLocalNodeValues<T>(int cIdx, T[][] nodeValuesPerFace) {
            var faces = Cells[cIdx].Faces;
            var retn = new T[faces.Count];
            for (int i = 0; i < retn.Length; i++) {
                int fp = Faces[faces[i]].GetFPPrev(cIdx);
                retn[i] = nodeValuesPerFace[fp][FacePoints[fp].Faces.IndexOf(faces[i])];
            }
            return retn;
        }
    }
}
