/*
 * Caches values derived from each Polyline: its total length, its cumulative segment lengths and a
 * spatial index of its segments. Each getter fetches or creates the polyline's block and lazily
 * creates the entry it needs. It then returns the stored value when the entry's recorded version
 * equals pl.UpdateVersion; otherwise it recomputes from the polyline and stores the result with
 * that version. Only dictionary access is done under a lock on the dictionary itself.
 */
using System.Collections.Generic;
using Geospatial.DataStructures;
using Geospatial.GeometricShapes;
using Utility.Structures;
using static Utility.Developer.Functions;

namespace Geospatial.Vectors
{
   public class PolylineCache
   {
      private readonly Dictionary<Polyline, PlCacheBlock> _cache = new Dictionary<Polyline, PlCacheBlock>();

      private class PlCacheEntry<T>
      {
         public void Set(T data, long version)
         {
            Data = data;
            VersionComputedAgainst = version;
         }

         public T Data;
         /// <summary>
         /// Starting at long.MinValue means a new entry fails the version check, and so gets
         /// computed on first use, unless UpdateVersion is itself long.MinValue.
         /// </summary>
         public long VersionComputedAgainst = long.MinValue;
      }

      private class PlCacheBlock
      {
         public PlCacheEntry<double> Length;

         public PlCacheEntry<double[]> CumulativeSegmentLengths;

         public PlCacheEntry<SpatialIndex<int>> SegmentSpatialIndex;
      }

      private class PlCollectionCacheBlock
      {

      }

      public PolylineCache()
      {
      }

      /// <summary>
      /// Gets the total length of all segments in the given Polyline,
      /// recomputing it only if the Polyline has been updated since it was last cached.
      /// </summary>
      public double Length(Polyline pl)
      {
         PlCacheBlock e = AccessOrCreate(pl);
         if (e.Length == null)
            e.Length = new PlCacheEntry<double>();
         // For example, if the value was cached at version 3 and UpdateVersion is now 4, the check
         // fails and the length is recomputed.
         if (e.Length.VersionComputedAgainst == pl.UpdateVersion) return e.Length.Data;
         double len = pl.ComputeLength();
         e.Length.Set(len, pl.UpdateVersion);
         return len;
      }

      public SpatialIndex<int> SegmentSpatialIndex(Polyline pl)
      {
         PlCacheBlock e = AccessOrCreate(pl);
         if (e.SegmentSpatialIndex == null) e.SegmentSpatialIndex = new PlCacheEntry<SpatialIndex<int>>();
         if (e.SegmentSpatialIndex.VersionComputedAgainst == pl.UpdateVersion) return e.SegmentSpatialIndex.Data;
         SpatialIndex<int> idx = pl.GenerateSegmentSpatialIndex();
         e.SegmentSpatialIndex.Set(idx, pl.UpdateVersion);
         return idx;
      }

      public double[] CumulativeSegmentLengths(Polyline pl)
      {
         PlCacheBlock e = AccessOrCreate(pl);
         if (e.CumulativeSegmentLengths == null) e.CumulativeSegmentLengths = new PlCacheEntry<double[]>();
         if (e.CumulativeSegmentLengths.VersionComputedAgainst == pl.UpdateVersion) return e.CumulativeSegmentLengths.Data;
         // The same array reference is stored and returned, so later cache hits hand callers that
         // same instance.
         double[] csl = pl.CumulativeSegmentLengths();
         e.CumulativeSegmentLengths.Set(csl, pl.UpdateVersion);
         return csl;
      }

      private PlCacheBlock AccessOrCreate(Polyline pl)
      {
         lock (_cache)
         {
            PlCacheBlock block = null;
            // On a miss an empty block is inserted, and the getters fill its entries on demand.
            if (!_cache.TryGetValue(pl, out block))
            {
               block = new PlCacheBlock();
               _cache[pl] = block;
            }
            return block;
         }
      }

      public void Clear()
      {

      }

      public void Clear(Polyline pl)
      {

      }
   }
}
