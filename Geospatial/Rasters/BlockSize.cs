/*
 * Immutable raster block dimensions with a (-1, -1) sentinel for "no block"; IsNull checks both
 * fields against it.
 */
namespace Geospatial.Rasters
{
    using System.Diagnostics;

    [DebuggerDisplay("{GetDebuggerDisplay(),nq}")]
    public struct BlockSize
    {
        public readonly static BlockSize NullBlockSize = new BlockSize(-1, -1);
        public readonly int Width;
        public readonly int Height;
        public int PixelCount => Width * Height;
        static public bool IsNull(BlockSize b) { return b.Width == -1 && b.Height == -1; }
        public bool IsNull() { return IsNull(this); }
        public bool IsSquare() { return Width == Height; }

        /// <summary>
        /// Takes height (rows) first and width (columns) second, the reverse of the [Width, Height]
        /// order the debugger shows.
        /// </summary>
        public BlockSize(int heightRowCount, int widthColCount)
        {
            this.Height = heightRowCount;
            this.Width = widthColCount;
        }

        private string GetDebuggerDisplay()
        {
            return $"[{this.Width}, {this.Height}]";
        }
        
    }
}
