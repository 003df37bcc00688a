using Geospatial.DataStructures;
using Geospatial.Vectors;

namespace Geospatial.Rendering.Layers
{
	public abstract partial class VectorRenderLayer
	{
		/// <summary>
		/// Applies a selection that covers every one of count elements: Remove clears the set,
		/// Toggle flips each element and the other modes leave all of them selected. True if the
		/// set changed.
		/// </summary>
		public static bool InfiniteExtentSelectHelper(SelectedSet set, SelectMode mode, int count)
		{
			long before = set.VersionXY;
			switch (mode)
			{
				case SelectMode.Remove:
					set.Clear();
					break;
				case SelectMode.Toggle:
					for (int i = 0; i < count; i++)
					{
						if (set.Contains(i))
							set.Remove(i);
						else
							set.Add(i);
					}
					break;
				default:
					for (int i = 0; i < count; i++)
						set.Add(i);
					break;
			}
			return set.VersionXY != before;
		}

		/// <summary>
		/// Applies the mode to the features that were hit: Replace makes them the selection,
		/// Append adds, Remove removes and Toggle flips them, and EnsureIncluded replaces the
		/// selection with them unless one of them is already selected. True if the set changed.
		/// </summary>
		public static bool SelectHelperPoint(IList<int> hits, HitTestArgs location, SelectMode mode, SelectedSet set)
		{
			long before = set.VersionXY;
			switch (mode)
			{
				case SelectMode.Replace:
					set.Clear();
					foreach (var fid in hits)
						set.Add(fid);
					break;
				case SelectMode.Append:
					foreach (var fid in hits)
						set.Add(fid);
					break;
				case SelectMode.Remove:
					foreach (var fid in hits)
						set.Remove(fid);
					break;
				case SelectMode.Toggle:
					foreach (var fid in hits)
					{
						if (set.Contains(fid))
							set.Remove(fid);
						else
							set.Add(fid);
					}
					break;
				case SelectMode.EnsureIncluded:
					if (!hits.Any(set.Contains))
					{
						set.Clear();
						foreach (var fid in hits)
							set.Add(fid);
					}
					break;
				default:
					throw new NotImplementedException();
			}
			return set.VersionXY != before;
		}

		/// <summary>
		/// Selects, by the mode, the elements of model inside the extent: candidates come from the
		/// model's spatial index and each is confirmed by hitTest. An infinite extent stands for
		/// all count elements.
		/// </summary>
		public static bool SelectHelper<TModel, TArg>(Extent selectExt, SelectedSet set, int count, SelectMode mode,
			TModel model, TArg arg, Func<int, TModel, TArg, bool> hitTest, Func<TModel, SpatialIndex<int>> getSpatialIndex)
		{
			if (selectExt.IsInfinite())
				return InfiniteExtentSelectHelper(set, mode, count);
			var hits = getSpatialIndex(model).GetElements(selectExt, true).Where(fid => hitTest(fid, model, arg)).ToList();
			return SelectHelperPoint(hits, null, mode, set);
		}
	}
}
