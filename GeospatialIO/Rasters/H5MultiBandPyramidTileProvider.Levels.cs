/*
 * Gives the pyramid tile provider a private array of multi-band tile providers, one per element.
 */
using System;
using Geospatial.Rasters;

namespace Geospatial.IO.Rasters
{
	public partial class H5MultiBandPyramidTileProvider<T>
	{
		private IMultiBandTileProvider<T>[] _pyramidLevels;
	}
}
