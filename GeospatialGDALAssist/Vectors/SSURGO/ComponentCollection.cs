/*
 * Holds components in insertion order alongside an index keyed by MapUnitKey, and attaches each
 * component's horizons. Rows must carry cokey, mukey, compname and comppct_r, read by direct cast.
 * Link appends, so calling it a second time adds the same horizons again.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Utility.Hashing;

namespace Geospatial.GDALAssist.Vectors.SSURGO
{
    public class ComponentCollection
    {
        private readonly List<Component> _components = new List<Component>();
        public int Count => _components.Count;

        /// <summary>
        /// Every Add feeds both the list and this index, keeping FindByMapUnitKey consistent with
        /// Count.
        /// </summary>
        private readonly Index<Component, string> _muKeyIndex = new Index<Component, string>(tx => tx.MapUnitKey);

        public void Add(Component tx)
        {
            _components.Add(tx);
            _muKeyIndex.Add(tx);
        }

        public void Add(DataRow dr)
        {
            string key = (string)dr["cokey"];
            string muKey = (string)dr["mukey"];
            string nm = (string)dr["compname"];
            int relPct = (int)dr["comppct_r"];
            Add(new Component(key, nm, relPct, muKey));
        }

        public void AddRange(DataTable dt)
        {
            for (int i = 0; i < dt.Rows.Count; i++)
            {
                Add(dt.Rows[i]);
            }
        }

        public List<Component> FindByMapUnitKey(string key) => _muKeyIndex.GetItems(key);

        /// <summary>
        /// Looks up each component's horizons by its Key in the given HorizonCollection and copies
        /// those references into its Horizons list.
        /// </summary>
        public void Link(HorizonCollection horizons)
        {
            for (int i = 0; i < Count; i++)
            {
                var co = _components[i];

                co.Horizons.AddRange(horizons.FindByComponentKey(co.Key));
            }
        }
    }
}
