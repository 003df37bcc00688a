/*
 * Loads map units from rows with table-prefixed column names, indexes them by key and attaches the
 * matching components. Each level's Link copies object references, so map unit, component and
 * horizon linking can run in any order once every collection is loaded.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Utility.Hashing;

namespace Geospatial.GDALAssist.Vectors.SSURGO
{
    public class MapUnitCollection
    {
        private readonly List<MapUnit> _mapUnits = new List<MapUnit>();
        /// <summary>
        /// Exposes the live list, so items added through it directly bypass the key index.
        /// </summary>
        public List<MapUnit> MapUnits => _mapUnits;
        public int Count => _mapUnits.Count;

        /// <summary>
        /// FindByKey returns every unit stored under a key as a list.
        /// </summary>
        private readonly Index<MapUnit, string> _keyIndex = new Index<MapUnit, string>(tx => tx.Key);

        public void Add(MapUnit tx)
        {
            _mapUnits.Add(tx);
            _keyIndex.Add(tx);
        }

        public void Add(DataRow dr)
        {
            string key = (string)dr["mapunit.mukey"];
            string sym = (string)dr["mapunit.musym"];
            string hydgrp = (string)dr["muaggatt.hydgrpdcd"];
            Add(new MapUnit(key, sym, hydgrp));
        }
         
        public void AddRange(DataTable dt)
        {
            for (int i = 0; i < dt.Rows.Count; i++)
            {
                Add(dt.Rows[i]);
            }
        }

        public List<MapUnit> FindByKey(string key) => _keyIndex.GetItems(key);

        public void Link(ComponentCollection components)
        {
            for (int i = 0; i < Count; i++)
            {
                var mu = _mapUnits[i];
                mu.Components.AddRange(components.FindByMapUnitKey(mu.Key));
            }
        }
    }
}
