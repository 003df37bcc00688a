using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

namespace Geospatial.Rasterizers {
    public class SlopingMeshMap : MeshMap {
        public List<SlopingCellMap> Cells;

        public SlopingMeshMap(Int32 meshIndex, List<SlopingCellMap> d2MapCells, List<Int32> faces, List<int> facepoints)
            : base(meshIndex, faces, facepoints) {
            Cells = d2MapCells;
        }

        /// <summary>
        /// Order and duplicates follow Cells as given; no de-duplication is done here.
        /// </summary>
        public override List<Int32> UniqueCells() {
            return Cells.Select(cell => cell.Index).ToList();
        }
    }

    [DebuggerDisplay("Cell {Index}: {MapPoints.Count} points")]
    public class SlopingCellMap {
        /// <summary>
        /// Pixel index of the raster cell covered by a polygon feature type
        /// </summary>
        public Int32 Index;

        public List<SlopingCellPoint> MapPoints { get; set; }

        /// <summary>
        /// Keeps the caller's list rather than copying it.
        /// </summary>
        public SlopingCellMap(Int32 cellIndex, List<SlopingCellPoint> cellPoints) {
            Index = cellIndex;
            MapPoints = cellPoints;
        }
    }

    /// <summary>
    /// One sample point within a covered raster cell, carrying interpolation weights for face
    /// points and face velocities.
    /// </summary>
    public class SlopingCellPoint {

        /// <summary>
        /// Pixel index of the raster cell covered by a polygon feature type
        /// </summary>
        public Int32 Index;

        /// <summary>
        /// Weights to apply against each polygon type at each face point
        /// </summary>
        public float[] FacePointWeights;

        /// <summary>
        /// Distance between each pixel and its corresponding face-edge (contributing velocity)
        /// </summary>
        public float[] VelocityWeights;

        /// <summary>
        /// The third argument is stored as VelocityWeights, not as face-point weights; arrays are
        /// kept by reference, not copied.
        /// </summary>
        public SlopingCellPoint(Int32 pxIdx, float[] fpWeights, float[] faceWeights) {
            Index = pxIdx;
            FacePointWeights = fpWeights;
            VelocityWeights = faceWeights;
        }
    }
}
