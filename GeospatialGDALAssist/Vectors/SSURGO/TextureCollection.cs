/*
 * Holds SSURGO texture records and texture groups, and the collections that index them by key,
 * name or horizon key. Texture and TextureGroup each define an equality that ignores their record
 * keys, paired with a matching hash, and the comparer classes expose that equality to hashed
 * containers. Rows with the same description and texture from different maps therefore compare
 * equal. TextureGroupCollection builds groups from chtexturegrp DataRows and keeps its list and
 * horizon-key index in step, so the horizon side can find groups by horizon key.
 */
using Utility.Hashing;

using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;

using Utility.Extensions;
using System.Linq;

namespace Geospatial.GDALAssist.Vectors.SSURGO
{

    #region Collection

    [DebuggerDisplay("{TextureName} ({InLieu})")]
    public class Texture
    {

        #region Readonly Data

        public readonly string Key;
        public readonly string TextureName;
        public readonly string InLieu;

        #endregion
        #region Constructors and Derivates

        public Texture(string txKey, string txName, string inLieu)
        {
            Key = txKey;
            TextureName = txName;
            InLieu = inLieu;
        }

        #endregion
        #region Public and Private Methods

        /// <summary>
        /// Compares only TextureName and InLieu; Key is left out, so records that differ only by
        /// key count as equal.
        /// </summary>
        public bool FunctionallyEquals(Texture other)
        {
            if (other == null) { return false; }

            return TextureName == other.TextureName && InLieu == other.InLieu;
        }

        /// <summary>
        /// Hashes the same two fields FunctionallyEquals compares, so equal textures always get
        /// equal hashes.
        /// </summary>
        public int GetKeylessHashCode()
        {
            return Hash.Combine(TextureName, InLieu);
        }

        #endregion
    }

    /// <summary>
    /// Lets hashed containers treat textures with different keys but the same name and in-lieu
    /// value as one entry. Two nulls are equal, and a null against a non-null is not.
    /// </summary>
    public class TextureComparer : IEqualityComparer<Texture>
    {

        #region IEqualityComparer<Texture> members

        public bool Equals(Texture x, Texture y)
        {
            if (x == null && y == null) { return true; }
            if (x == null || y == null) { return false; }

            return x.FunctionallyEquals(y);
        }

        public int GetHashCode(Texture obj)
        {
            return obj.GetKeylessHashCode();
        }

        #endregion
    }

    /// <summary>
    /// Each Add updates the list and both indexes together, so a texture found by key can also be
    /// found by name.
    /// </summary>
    public class TextureCollection
    {

        #region Private Data

        private List<Texture> _textures;
        /// <summary>
        /// Indexes are built with key selectors, so the selected field must not change after Add;
        /// the fields are readonly, so it cannot.
        /// </summary>
        private Index<Texture, string> _keyIndex = new Index<Texture, string>(tx => tx.Key);
        private Index<Texture, string> _nameIndex = new Index<Texture, string>(tx => tx.TextureName);

        #endregion
        #region Constructors

        public TextureCollection()
        {
            _textures = new List<Texture>();
        }

        #endregion
        #region Public Methods

        public void Add(Texture tx)
        {
            _textures.Add(tx);
            _keyIndex.Add(tx);
            _nameIndex.Add(tx);
        }

        public List<Texture> FindByKey(string key) => _keyIndex.GetItems(key);

        public List<Texture> FindByName(string name) => _nameIndex.GetItems(name);

        #endregion
    }

    #endregion
    #region Texture Group

    [DebuggerDisplay("{DebugDisplay()}")]
    public class TextureGroup
    {
        /// <summary>
        /// Fields not set by the chosen constructor keep their defaults: HorizonKey is null and
        /// IsRepresentative is false in the shorter overloads.
        /// </summary>
        public readonly string Key;
        public readonly string Description;
        public readonly string Texture;
        public readonly string HorizonKey;
        public readonly bool IsRepresentative;
        public readonly List<Texture> Textures;

        public TextureGroup(string tgKey, string tgDesc, string texture)
        {
            Key = tgKey;
            Description = tgDesc;
            Texture = texture;
            Textures = new List<Texture>();
        }

        public TextureGroup(string tgKey, string tgDesc, string texture, string hzKey)
        {
            Key = tgKey;
            Description = tgDesc;
            Texture = texture;
            HorizonKey = hzKey;
            Textures = new List<Texture>();
        }

        /// <summary>
        /// Only this overload sets IsRepresentative; TextureGroupCollection.Add(DataRow) always
        /// uses it.
        /// </summary>
        public TextureGroup(string tgKey, string tgDesc, string texture, string hzKey, bool rv)
        {
            Key = tgKey;
            Description = tgDesc;
            Texture = texture;
            HorizonKey = hzKey;
            IsRepresentative = rv;
            Textures = new List<Texture>();
        }

        #region Public Methods

        /// <summary>
        /// Do not include the key for comparison since will be different potentially between different maps.
        /// </summary>
        /// <param name="other"></param>
        /// <returns></returns>
        public bool FunctionallyEquals(TextureGroup other)
        {
            if (other == null) { return false; }

            return Description == other.Description && Texture == other.Texture;
        }

        /// <summary>
        /// The textures are not used for queries, but Textures are needed for the model.
        /// </summary>
        /// <returns></returns>
        public int GetKeylessHashCode()
        {
            return Hash.Combine(Description, Texture);
        }

        /// <summary>
        /// Prefers the group's own Texture string. If that is empty and the group has no textures,
        /// it returns "". Otherwise it uses the first texture's name, falling back to its in-lieu
        /// value when the name is null.
        /// </summary>
        public string BestTextureName()
        {
            if (!String.IsNullOrEmpty(Texture)) { return Texture; }
            if (Textures.Count == 0) { return ""; }

            var tx = Textures.First();
            return tx.TextureName ?? tx.InLieu;
        }

        #endregion
        #region Private Methods

        private string DebugDisplay()
        {
            return this.Description + " with " + this.Textures.Count.ToString() + " Textures";
        }
        #endregion
    }
    #endregion
    #region #

    /// <summary>
    /// Applies TextureGroup's key-free equality and hash, so groups from different maps with the
    /// same description and texture collapse together.
    /// </summary>
    public class TextureGroupComparer : IEqualityComparer<TextureGroup>
    {
        public bool Equals(TextureGroup x, TextureGroup y)
        {
            if (x == null && y == null) { return true; }
            if (x == null || y == null) { return false; }

            return x.FunctionallyEquals(y);
        }

        public int GetHashCode(TextureGroup obj)
        {
            return obj.GetKeylessHashCode();
        }
    }

    public class TextureGroupCollection
    {

        #region Private Data

        public readonly List<TextureGroup> Groups;
        /// <summary>
        /// Keyed by HorizonKey, so groups made with the three-argument constructor are all indexed
        /// under a null key.
        /// </summary>
        private readonly Index<TextureGroup, string> _hzKeyIndex;
        #endregion
        #region Properties

        public int Count => Groups.Count;

        #endregion
        #region Constructors

        public TextureGroupCollection()
        {
            Groups = new List<TextureGroup>();
            this._hzKeyIndex = new Index<TextureGroup, string>(tx => tx.HorizonKey);
        }
        #endregion
        #region Public Methods

        /// <summary>
        /// Updates both Groups and the horizon key index so they stay in step.
        /// </summary>
        public void Add(TextureGroup tx)
        {
            Groups.Add(tx);
            this._hzKeyIndex.Add(tx);
        }

        /// <summary>
        /// Reads the five chtexturegrp columns by name; the row must come from a query that selects
        /// chtgkey, texdesc, texture, chkey and rvindicator.
        /// </summary>
        public void Add(DataRow dr)
        {
            var tgKey = (string)dr["chtgkey"];
            var tgName = (string)dr["texdesc"];
            var tgTexture = (string)dr["texture"];
            var hzKey = (string)dr["chkey"];
            bool rvBool;
            var rv = (string)dr["rvindicator"];
            // Only a value matching "yes" marks the group as representative; any other string
            // gives false.
            if (rv.RoughlyEquals("yes"))
            {
                rvBool = true;
            }
            else
            {
                rvBool = false;
            }
            this.Add(new TextureGroup(tgKey, tgName, tgTexture, hzKey, rvBool));
        }

        public void AddRange(DataTable dt)
        {
            // Rows are added in table order, so Groups and each horizon's index entries keep the
            // order of the query result.
            for (int iRow = 0; iRow < dt.Rows.Count; iRow++)
            {
                Add(dt.Rows[iRow]);
            }
        }

        public List<TextureGroup> FindByHorizonKey(string key) => _hzKeyIndex.GetItems(key);

        #endregion
    }

    #endregion
}
