/*
 * Opens an HDF5 raster dataset as a pyramid of tile providers, with the full-resolution dataset at
 * index 0 and any overview levels after it. TryOpen first opens the base dataset, then checks for
 * an overview group whose name is derived from the dataset name. If that group exists, it opens
 * levels 1 to N in order. The summary properties all read from level 0.
 */
using System;
using H5Assist;
using Geospatial.Rasters;
using Geospatial.Vectors;
using Utility;
using Utility.Logging;

namespace Geospatial.IO.Rasters
{
	public partial class H5MultiBandPyramidTileProvider<T> : IMultiBandPyramidTileProvider<T>
		where T : unmanaged, IEquatable<T>
	{
		public IMultiBandTileProvider<T>[] PyramidLevel => _pyramidLevels;
		public int ProfileCount => _pyramidLevels[0].ProfileCount;
		public Extent ValidExtent => _pyramidLevels[0].ValidExtent;
		public T? NoDataValue => _pyramidLevels[0].NoDataValue;

		public static OperationResult TryOpen(NativeResourceWrapper<H5Reader> hwrap, string datasetName, out H5MultiBandPyramidTileProvider<T> result)
		{
			// A null or disposed wrapper throws, while a failed base open returns the failed
			// result and leaves result null.
			if (hwrap == null|| hwrap.IsDisposed) throw new ArgumentException("hwrap is null or disposed.");
			OperationResult or = H5MultiBandTileProvider<T>.TryOpen(hwrap, datasetName, out H5MultiBandTileProvider<T> baseLvl);
			if (!or.Result) { result = null; return or; }
			
			H5MultiBandPyramidTileProvider<T> retn = new H5MultiBandPyramidTileProvider<T>();
			string expectedGroup = H5RasterWriter.GetDefaultOverviewGroupName(datasetName);
			hwrap.UseResource(hr =>
			{
				if (hr.ExistsAsGroup(expectedGroup))
				{
					int pyramidLevelCount = hr.GetDatasetCount(expectedGroup);
					// One extra slot holds the base level, so a group with 3 datasets gives an
					// array of 4.
					retn._pyramidLevels = new IMultiBandTileProvider<T>[pyramidLevelCount + 1];
					retn._pyramidLevels[0] = baseLvl;
					for (int i = 1; i <= pyramidLevelCount; i++)
					{
						string path = H5RasterWriter.GetDefaultOverviewLevelName(expectedGroup, i);
						OperationResult nextlo = H5MultiBandTileProvider<T>.TryOpen(hwrap, path, out H5MultiBandTileProvider<T> nextlvl);
						// A failing overview level throws out of the callback instead of returning
						// a failed OperationResult.
						if (!nextlo.Result) throw new Exception("Pyramid lvl failed to load");
						retn._pyramidLevels[i] = nextlvl;
					}
				}
				else
				{
					// Without an overview group, the pyramid has only the base level.
					retn._pyramidLevels = new IMultiBandTileProvider<T>[1];
					retn._pyramidLevels[0] = baseLvl;
				}
			});

			result = retn;
			return OperationResult.Success();
		}
	}
}
