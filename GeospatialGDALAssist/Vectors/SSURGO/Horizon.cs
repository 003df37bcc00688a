/*
 * Represents one soil horizon, a depth interval within a component, together with its texture
 * groups, and defines an equality that ignores keys. TextureGroups starts empty and is filled from
 * outside, for example by HorizonCollection.Link. FunctionallyEquals and GetKeylessHashCode let
 * HorizonComparer match horizons from different components that share a name and depths.
 */
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Linq;
using Utility.Hashing;

namespace Geospatial.GDALAssist.Vectors.SSURGO
{
    [DebuggerDisplay("{" + nameof(DebugDisplay) + "()}")]
    public class Horizon
    {
        public readonly string Key;
        public readonly string Name;
        public readonly int DepthTop, DepthBottom;
        public readonly string ComponentKey;
        public readonly List<TextureGroup> TextureGroups;

        public Horizon(string hzKey, string hzName, int depthTop, int depthBot)
        {
            Key = hzKey;
            Name = hzName;

            DepthTop = depthTop;
            DepthBottom = depthBot;
            TextureGroups = new List<TextureGroup>();
        }

        public Horizon(string hzKey, string hzName, int depthTop, int depthBot, string coKey)
        {
            Key = hzKey;
            Name = hzName;

            DepthTop = depthTop;
            DepthBottom = depthBot;
            ComponentKey = coKey;
            TextureGroups = new List<TextureGroup>();
        }

        /// <summary>
        /// Prefers the first group flagged IsRepresentative. With none flagged it falls back to the
        /// first group, and with no groups it returns null.
        /// </summary>
        public TextureGroup DominantTextureGroup()
        {
            for (int i = 0; i < TextureGroups.Count; i++)
            {
                var tg = TextureGroups[i];
                if (tg.IsRepresentative)
                    return tg;
            }

            return TextureGroups.FirstOrDefault();
        }

        /// <summary>
        /// Compares only Name, DepthTop and DepthBottom; Key, ComponentKey and texture groups play
        /// no part.
        /// </summary>
        public bool FunctionallyEquals(Horizon other)
        {
            if (other == null) return false;

            return (Name == other.Name &&
                    DepthTop == other.DepthTop &&
                    DepthBottom == other.DepthBottom);
        }

        /// <summary>
        /// Combines the name, both depths and one combined hash of every texture group's keyless
        /// hash, leaving out Key and ComponentKey.
        /// </summary>
        public int GetKeylessHashCode()
        {
            return Hash.Combine(new object[]{
                Name,
                DepthTop,
                DepthBottom,
                Hash.Combine(TextureGroups.Select(tg => tg.GetKeylessHashCode())),
            });
        }

        private string DebugDisplay()
        {
            return Name + " with " + TextureGroups.Count.ToString() + " Texture Groups";
        }
    }
}
