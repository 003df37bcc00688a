/*
 * Finds features under a query point by taking candidates from a spatial index within a
 * pixel-based radius and keeping those the subclass's exact test accepts. The subclass computes
 * the index once, under a lock, and it is reused after that.
 */
using Geospatial.DataStructures;
using Geospatial.Vectors;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Utility;

namespace Geospatial.Rendering.Layers
{
	public abstract partial class VectorRenderLayer
	{
		public static int HitTestPixelCount = 5;

		private SpatialIndex<int> _spatialIndex;

		public abstract bool HitTest(int candidateIdx, HitTestArgs args);

		public virtual IEnumerable<int> HitTest(HitTestArgs args, bool returnSorted)
		{
			// Not every vector layer creates a spatial index.
			SpatialIndex<int> index = EnsureGetSpatialIndex();
			if (index == null)
			{
				yield break;
			}

			// The radius is HitTestPixelCount map cells, so 5 cells of 0.5 units gives a radius of
			// 2.5 units.
			IEnumerable<int> candidates = index.GetElements(args.QueryPoint, HitTestPixelCount * args.MapWindow.CellSize, true);
			if (returnSorted)
			{
				// Sorting by index makes the first match the lowest-numbered feature.
				candidates = candidates.OrderBy(i => i);
			}

			foreach (int candidate in candidates)
			{
				if (HitTest(candidate, args))
				{
					yield return candidate;
				}
			}
		}

		public void DebugRenderSpatialIndex()
		{
			// Adds the index's grid as a pre-render stage drawn in pink.
			RasterDefinitionRenderLayer rsi = new RasterDefinitionRenderLayer(this.EnsureGetSpatialIndex().Raster);
			rsi.VectorSymbology.PenColor = System.Windows.Media.Colors.DeepPink;
			this.AddPreRenderStage(rsi);
		}

		public SpatialIndex<int> EnsureGetSpatialIndex()
		{
			return LazyThreadsafe<SpatialIndex<int>>.AllocateOnce(ref _spatialIndex, _spIdxLock, () => ComputeSpatialIndex());
		}

		private readonly object _spIdxLock = new object();
		
		protected abstract SpatialIndex<int> ComputeSpatialIndex();
	}
}
