/*
 * Collects debug snapshots taken while building a mesh: named and stepwise Tin captures, a
 * connectivity byte array and burned segments paired with two indices. The collections start empty
 * so callers can add at once, while the single Tin fields and the byte array start null.
 */
using Geospatial.Meshing;
using System.Collections.Generic;

namespace Geospatial.Vectors
{
    public class MeshDiagnosticInfo
    {
        public Tin                              PerimeterDevTin;
        public Tin                              MeshTin;
        public byte[]                           CellConnectivityGraph;
        public Dictionary<string, Tin>          Tins = new Dictionary<string, Tin>();
        public List<Tin>                        StepByStep = new List<Tin>();
        public List<BurnedSegmentDiagnosticInfo>BurnedSegments = new List<BurnedSegmentDiagnosticInfo>();
    }

    public class BurnedSegmentDiagnosticInfo
    {
        public Segment      Segment;
        public int          IndexA;
        public int          IndexB;

        /// <summary>
        /// Stores the segment and both indices exactly as given, with no checks.
        /// </summary>
        public BurnedSegmentDiagnosticInfo(Segment seg, int idxA, int idxB)
        {
            Segment = seg;
            IndexA = idxA;
            IndexB = idxB;
        }
    }
}
