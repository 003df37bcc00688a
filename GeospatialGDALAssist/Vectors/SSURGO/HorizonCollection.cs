/*
 * Loads horizons from table rows and makes them findable both by their own key and by the key of
 * the owning component, then attaches texture groups to each horizon. Add writes to the list and
 * to both indexes together, so every lookup covers every horizon added. Link reads from the
 * TextureGroupCollection it is given and appends on each call.
 */
using System.Collections.Generic;
using System.Data;
using Utility.Hashing;

namespace Geospatial.GDALAssist.Vectors.SSURGO
{
    /// <summary>
    /// This class stores chkey, cokey, hzname, hzdept_r, hzdepb_r
    /// </summary>
    public class HorizonCollection
    {
        public readonly List<Horizon> Horizons = new List<Horizon>();
        public TextureGroupCollection TextureGroupCollection;

        public int Count => Horizons.Count;

        private readonly Index<Horizon, string> _coKeyIndex;
        private readonly UniqueIndex<Horizon, string> _hzKeyIndex;

        public HorizonCollection()
        {
            // Both indexes are built over this one shared HashSet instance.
            var hashSet = new HashSet<Horizon>();
            _coKeyIndex = new Index<Horizon, string>(hz => hz.ComponentKey, hashSet);
            _hzKeyIndex = new UniqueIndex<Horizon, string>(hz => hz.Key, hashSet);
        }

        public void Add(Horizon tx)
        {
            Horizons.Add(tx);
            _hzKeyIndex.Add(tx);
            _coKeyIndex.Add(tx);
        }

        /// <summary>
        /// Direct casts mean a DBNull or non-int depth cell throws InvalidCastException.
        /// </summary>
        public void Add(DataRow dr)
        {
            string key = (string)dr["chkey"];
            string coKey = (string)dr["cokey"];
            string nm = (string)dr["hzname"];
            int depthTop = (int)dr["hzdept_r"];
            int depthBot = (int)dr["hzdepb_r"];

            Add(new Horizon(key, nm, depthTop, depthBot, coKey));
        }

        public void AddRange(DataTable dt)
        {
            for (int i = 0; i < dt.Rows.Count; i++)
            {
                Add(dt.Rows[i]);
            }
        }

        public List<Horizon> FindByComponentKey(string key) => _coKeyIndex.GetItems(key);

        /// <summary>
        /// Returns the single horizon for a chkey, or the unique index's default when it is absent.
        /// </summary>
        public Horizon FindByKey(string key) => _hzKeyIndex.GetItemOrDefault(key);

        public void Link(TextureGroupCollection txGroups)
        {
            for (int i = 0; i < Count; i++)
            {
                var hz = Horizons[i];
                hz.TextureGroups.AddRange(txGroups.FindByHorizonKey(hz.Key));
            }
        }
    }
}
