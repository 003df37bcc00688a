/*
 * One area record holding authority, code, name, description and spatial extent.
 */
using Geospatial.Vectors;

namespace Geospatial.IO
{
    public struct AreaTableStruct
    {
        public string AuthName;
        public int Code;
        public string Name;
        public string Description;
        public Extent Extent;
    }
}
