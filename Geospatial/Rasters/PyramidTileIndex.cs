/*
 * Value keys that name a tile by pyramid level and tile index, and optionally by file index too,
 * for use in hashed collections.
 */
using System;

namespace Geospatial.Rasters
{
    public struct PyramidTileIndex : IEquatable<PyramidTileIndex>
    {
        public int PyramidLevel;
        public int TileIndex;
        public PyramidTileIndex(int pLevel, int tileIdx)
        {
            PyramidLevel = pLevel;
            TileIndex = tileIdx;
        }
        /// <summary>
        /// Hashes and compares both fields, so two instances with the same level and tile are the
        /// same key.
        /// </summary>
        public override int GetHashCode() => HashCode.Combine(PyramidLevel, TileIndex);

        public bool Equals(PyramidTileIndex other) => PyramidLevel == other.PyramidLevel && TileIndex == other.TileIndex;
    }

    public struct FilePyramidTileIndex : IEquatable<FilePyramidTileIndex>
    {
        public int FileIndex;
        public int PyramidLevel;
        public int TileIndex;
        public FilePyramidTileIndex(int fileIdx, int pLevel, int tileIdx)
        {
            FileIndex = fileIdx;
            PyramidLevel = pLevel;
            TileIndex = tileIdx;
        }

        /// <summary>
        /// Builds the file-qualified key from a file index and an existing level-and-tile key.
        /// </summary>
        public FilePyramidTileIndex(int fileIdx, PyramidTileIndex pti)
        {
            FileIndex = fileIdx;
            PyramidLevel = pti.PyramidLevel;
            TileIndex = pti.TileIndex;
        }

        /// <summary>
        /// Equality needs all three fields to match; the same tile from another file is a different
        /// key.
        /// </summary>
        public override int GetHashCode() => HashCode.Combine(FileIndex, PyramidLevel, TileIndex);

        public bool Equals(FilePyramidTileIndex other) => FileIndex == other.FileIndex && PyramidLevel == other.PyramidLevel && TileIndex == other.TileIndex;
    }
}
