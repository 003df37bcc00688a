/*
 * Holds one mesh's list of raster cells, each with its own list of point indexes. The base class
 * keeps the mesh index and its face and face-point lists.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

namespace Geospatial.Rasterizers {
    public class FlatMeshMap : MeshMap {
        public List<FlatCellMap> Cells;

        public FlatMeshMap(Int32 meshIdx, List<FlatCellMap> cellList, List<int> uniqueFaces, List<int> uniqueFacepoints)
            : base(meshIdx, uniqueFaces, uniqueFacepoints) {
            Cells = cellList;
        }

        /// <summary>
        /// Returns cell indexes in list order and keeps any duplicates present in Cells.
        /// </summary>
        public override List<Int32> UniqueCells() {
            return Cells.Select(cell => cell.Index).ToList();
        }
    }

    [DebuggerDisplay("Cell {Index}: {PointIndexes.Count} points")]
    public class FlatCellMap {

        /// <summary>
        /// Pixel index of the raster cell covered by a polygon feature type
        /// </summary>
        public Int32 Index;

        public List<Int32> PointIndexes { get; set; }

        /// <summary>
        /// Returns the same list instance as PointIndexes, so a change made through either is seen
        /// by both.
        /// </summary>
        public List<Int32> MapPoints {
            get { return PointIndexes; }
        }

        public FlatCellMap(Int32 cellIndex) {
            Index = cellIndex;
            PointIndexes = new List<Int32>();
        }

        /// <summary>
        /// Stores the given list reference, not a copy.
        /// </summary>
        public FlatCellMap(Int32 cellIndex, List<Int32> points) {
            Index = cellIndex;
            PointIndexes = points;
        }
    }
}
