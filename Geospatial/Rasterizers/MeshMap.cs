/*
 * Abstract base that stores a mesh index with its face and face-point index lists. Subclasses
 * supply UniqueCells from their own cell collections.
 */
using System;
using System.Collections.Generic;

namespace Geospatial.Rasterizers {
    public abstract class MeshMap {

        public MeshMap(Int32 meshIdx, List<Int32> uniqueFaces, List<Int32> uniqueFacepoints) {
            MeshIndex = meshIdx;
            UniqueFaces = uniqueFaces;
            UniqueFacePoints = uniqueFacepoints;
        }

        public Int32 MeshIndex { get; }

        public List<Int32> UniqueFaces { get; }

        public List<Int32> UniqueFacePoints { get; }

        public abstract List<Int32> UniqueCells();
    }
}
