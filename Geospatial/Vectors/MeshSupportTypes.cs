/*
 * Supporting value and record types used around a Mesh: an error record that lists offending
 * cells, faces and points, a sink accumulator that sums contributing area and area-weighted
 * elevation, and single-pass cell area statistics. Cell and face station ranges describe spans
 * along a profile, with a start-station comparer for sorting. VirtualMeshCellPolygonCollection is
 * a read-only list view that fetches each cell polygon from the mesh on demand instead of storing
 * polygons.
 */
using Geospatial;
using System;
using System.Collections.Generic;
using Utility;
using System.Collections;

namespace Geospatial.Vectors
{
    /// <summary>
    /// The lists are reference fields, so they stay null until a caller assigns them.
    /// </summary>
    public class MeshError
    {
        public MeshStatus       Status;
        public string           Message;
        public List<int>        BadCells;
        public List<int>        BadFaces;
        public List<int>        BadFacePoints;
        public List<Point>      BadPoints;
    }

    //*************************************************************************

    public struct MeshSink
    {
        /// <summary>
        /// The constructor creates RidgeFaces, but a default(MeshSink) leaves it null.
        /// </summary>
        public int          Cell;
        public List<int>    RidgeFaces;

        // Sink stats
        public int          ContributingCellCount;
        /// <summary>
        /// Running total of the areas passed to AddCell; dividing the weighted sum below by it
        /// gives the area-weighted mean elevation.
        /// </summary>
        private double      _ContributingArea;
        private double      _ContributingAreaElevation;            // =sigma(cells, cell-area(cell)*cell-elevation(cell))

        public MeshSink(int c)
        {
            Cell = c;
            RidgeFaces = new List<int>();
            ContributingCellCount = 0;
            _ContributingArea = 0;
            _ContributingAreaElevation = 0;
        }

        /// <summary>
        /// MeshSink is a struct, so AddCell changes only the copy it runs on; call it on a variable
        /// or array element, not on a copy returned by a list indexer or property.
        /// </summary>
        public void AddCell(double cellArea, double cellElevation)
        {
            // Each call counts one cell. For example, cells (area 2, elevation 10) and (area 3,
            // elevation 20) give a count of 2, an area of 5 and a weighted sum of 80, so the mean
            // is 80 / 5 = 16.
            ++ContributingCellCount;
            _ContributingArea += cellArea;
            _ContributingAreaElevation += (cellArea * cellElevation);
        }
    }

    //*************************************************************************

    public class MeshStatistics
    {
        public int      CellMaximumAreaIndex;
        public int      CellMinimumAreaIndex;
        public double   CellMaximumArea;
        public double   CellMinimumArea;
        public double   CellAverageArea;
        public double   CellsTotalArea;

        /// <summary>
        /// Makes one pass over every cell, reading each area from CellPolygonArea.
        /// </summary>
        public static MeshStatistics ComputeCellStatistics(Mesh mesh)
        {
            // The maximum starts at 0 and the minimum at MaxValue, so a real area replaces them.
            // If every area is 0 or below, CellMaximumAreaIndex stays -1.
            MeshStatistics stats = new MeshStatistics()
            {
                CellMaximumAreaIndex = -1,
                CellMinimumAreaIndex = -1,
                CellMaximumArea = 0.0,
                CellMinimumArea = double.MaxValue,
                CellAverageArea = 0.0,
                CellsTotalArea = 0.0
            };

            for (int c = 0; c < mesh.CellCount; ++c)
            {
                double area = mesh.CellPolygonArea(c);
                // Strict > and < keep the first index on ties. For example, areas 4, 1, 4 give max
                // index 0, min index 1, total 9 and average 3.
                if (area > stats.CellMaximumArea)
                {
                    stats.CellMaximumArea = area;
                    stats.CellMaximumAreaIndex = c;
                }
                if (area < stats.CellMinimumArea)
                {
                    stats.CellMinimumArea = area;
                    stats.CellMinimumAreaIndex = c;
                }
                stats.CellsTotalArea += area;
            }

            // With zero cells this is 0.0 / 0, which is NaN, and both indices stay -1.
            stats.CellAverageArea = stats.CellsTotalArea / mesh.CellCount;
            return stats;
        }
    }

    //*************************************************************************

    public struct ProfileCellRange
    {
        public int      Cell;
        public double   StationStart;
        public double   StationEnd;

        public ProfileCellRange(int c, double sStart, double sEnd)
        {
            Cell = c;
            StationStart = sStart;
            StationEnd = sEnd;
        }

        /// <summary>
        /// Three-way result fits Comparison&lt;ProfileCellRange&gt;, so List.Sort can order ranges
        /// by start station. A NaN on either side fails both tests and returns 1.
        /// </summary>
        public static int CompareStationStart(ProfileCellRange a, ProfileCellRange b)
        {
            if (a.StationStart < b.StationStart) return -1;
            if (a.StationStart == b.StationStart) return 0;
            return 1;
        }
    }

    //*************************************************************************

    public struct ProfileFaceRange
    {
        /// <summary>
        /// Plain record of a face, its FPStartIdx and FPEndIdx values and its station span, stored
        /// as given.
        /// </summary>
        public int      Face;
        public int      FPStartIdx;
        public int      FPEndIdx;
        public double   StationStart;
        public double   StationEnd;
    
        public ProfileFaceRange(int f, int fpStart, int fpEnd, double sStart, double sEnd)
        {
            Face = f;
            FPStartIdx = fpStart;
            FPEndIdx = fpEnd;
            StationStart = sStart;
            StationEnd = sEnd;
        }
    }

    //*************************************************************************

    public class VirtualMeshCellPolygonCollection : IReadOnlyList<Polygon>
    {
        /// <summary>
        /// Exposes only cell indices 0 through NonVirtualCellCount - 1.
        /// </summary>
        public int Count
        {
            get
            {
                return _mesh.NonVirtualCellCount;
            }
        }

        public Polygon this[int index] {
            get
            {
                // An index at or above Count throws. Otherwise the polygon is fetched from the
                // mesh on every access, and this class caches nothing.
                if (index >= Count)
                {
                    throw new ArgumentOutOfRangeException();
                }
                return _mesh.CellPolygon(index);
            }
        }

        private Mesh    _mesh;

        public VirtualMeshCellPolygonCollection(Mesh mesh)
        {
            _mesh = mesh;
        }

        public IEnumerator<Polygon> GetEnumerator()
        {
            // Both enumerator forms share one lazy iterator.
            return GetEnumerator_Internal();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator_Internal();
        }

        private IEnumerator<Polygon> GetEnumerator_Internal()
        {
            // Count is read again on each step, so a change in NonVirtualCellCount during
            // enumeration changes how many polygons are yielded.
            for (int n = 0; n < Count; ++n)
            {
                yield return _mesh.CellPolygon(n);
            }
        }
    }
}
