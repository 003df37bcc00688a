/*
 * Represents a soil map unit with its symbol, its hydrologic soil group and the components
 * attached to it by MapUnitCollection.Link.
 */
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;

namespace Geospatial.GDALAssist.Vectors.SSURGO
{
    [DebuggerDisplay("{" + nameof(Symbol) + "} - {" + nameof(HydrologicSoilGroup) + "}")]
    public class MapUnit
    {
        public readonly string Key, Symbol, HydrologicSoilGroup;
        public readonly List<Component> Components;

        public MapUnit(string mukey, string musym, string hydrSoilGrp)
        {
            Key = mukey;
            Symbol = musym;
            HydrologicSoilGroup = hydrSoilGrp;
            Components = new List<Component>();
        }

        /// <summary>
        /// Column names carry table prefixes, so the row must come from a table whose columns are
        /// named exactly mapunit.mukey, mapunit.musym and muaggatt.hydgrpdcd.
        /// </summary>
        public MapUnit(DataRow muRow)
        {
            Key = (string)muRow["mapunit.mukey"];
            Symbol = (string)muRow["mapunit.musym"];
            HydrologicSoilGroup = (string)muRow["muaggatt.hydgrpdcd"];
            Components = new List<Component>();
        }
    }
}
