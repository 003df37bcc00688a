using Utility.Logging;

namespace Geospatial.Vectors {
    public partial class Mesh {
        /// <summary>
        /// Messages about faults found in a mesh, in the form PropertyTableErrors uses.
        /// </summary>
        public static class ErrorCodes {
            public static readonly MessageClass BadCellPolygon = new MessageClass(
                identifier: "Mesh" + '_' + nameof(BadCellPolygon),
                severity: MessageSeverity.Error,
                textTemplate: @"Cell {CellIndex} near ({X},{Y}) does not have a valid polygon.");

            public static Message GetBadCellPolygon(int cellIndex, Point cellCenter) => BadCellPolygon.Create(cellIndex, cellCenter.X, cellCenter.Y);
        }
    }
}
