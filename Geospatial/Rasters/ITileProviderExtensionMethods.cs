namespace Geospatial.Rasters
{
	/// <summary>
	/// Useful extension methods for tile providers.
	/// </summary>
	public static class ITileProviderExtensionMethods
	{
		/// <summary>
		/// Gets the RasterDefinition for the tile at given index.
		/// </summary>
		public static RasterDefinition GetTileRasterDefinition<T>(this ITileProvider<T> tr, int tileIdx) where T : struct
		{
			// The flat tile index is turned into a (row,col) pixel on the tiled grid before
			// building the definition.
			return GetTileRasterDefinition(tr, tr.TiledRasterDefinition.CellIndex2D(tileIdx));
		}

		/// <summary>
		/// Gets the RasterDefinition for the tile at given (row,col) index.
		/// </summary>
		public static RasterDefinition GetTileRasterDefinition<T>(this ITileProvider<T> tr, Pixel tileIdx) where T : struct
		{
			// Each tile covers one cell of the tiled grid and is TileSize cells on each side.
			return new RasterDefinition(tr.TiledRasterDefinition.CellExtent(tileIdx),
				tr.TileSize, tr.TileSize);
		}

		/// <summary>
		/// Read a tile by integer index. 
		/// </summary>
		/// <remarks>Reuses the array given.</remarks>
		public static void ReadTile<T>(this ITileProvider<T> tr, int tileIdx, ref T[] data) where T : struct
		{
			// The array passed in may be reused or replaced by the provider, so callers must use
			// the value left in data afterwards.
			tr.ReadTile(tr.TiledRasterDefinition.CellIndex2D(tileIdx), ref data);
		}

		/// <summary>
		/// Read a tile by (row,col) index.
		/// </summary>
		/// <remarks>Creates a new array for the output.</remarks>
		public static T[] ReadTile<T>(this ITileProvider<T> prov, Pixel px) where T : struct
		{
			// Starting from null lets the provider allocate a fresh array for every call.
			T[] tile = null;
			prov.ReadTile(px, ref tile);
			return tile;
		}

		/// <summary>
		/// Read a tile by integer index.
		/// </summary>
		/// <remarks>Creates a new array for the output.</remarks>
		public static T[] ReadTile<T>(this ITileProvider<T> prov, int px) where T : struct
		{
			T[] tile = null;
			ReadTile(prov, px, ref tile);
			return tile;
		}
	}
}
