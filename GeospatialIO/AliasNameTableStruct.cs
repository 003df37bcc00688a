/*
 * One row of alias data: an alternate name for an authority code in a table, with its source.
 */
namespace Geospatial.IO
{
    public struct AliasNameTableStruct
    {
        public string table_name;
        public string auth_name;
        public int code;
        public string alt_name;
        public string source;
    }
}
