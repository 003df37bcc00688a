using Geospatial.Vectors;
using System;

namespace Geospatial.GDALAssist.TileMapService
{

	/// <summary>
	/// Tile arithmetic for the spherical web map grid, whose square world spans plus and minus
	/// MERCATOR_EDGE on both axes.
	/// </summary>
	public abstract class MercatorTiledRegion
	{

		#region Constants

		/// <summary>
		/// The origin shift is the distance from 0,0 to the left of the map in the x direction.
		/// This distance is the same distance to get from 0,0 to the top of the map in the y direction.
		/// This corresponds to the fractional units to exceed the world mercator
		/// extent of -180 to 180 in lat-long coordinate space. In mercator terms, it is roughly 20 million meters.
		/// </summary>
		public const double MERCATOR_EDGE = + 20037508.342789244;

		public const int TileWidth = 256;
		public const int TileHeight = 256;
		#endregion

		#region / Constructors

		protected MercatorTiledRegion()
		{ }

		#endregion

		#region Public Methods

		public static int GetLeftTileIdx(int zoom, Extent mercatorBBox)
		{
			int tilesPerRow = NumTilesWide(zoom);
			// Shifts x so the left edge of the world is zero, scales it to 0 to 1 and multiplies
			// by tiles per row; at zoom 1, x = 0 gives index 1.
			return (int)Math.Floor((mercatorBBox.UpperLeft.X + MERCATOR_EDGE) / (2 * MERCATOR_EDGE) * tilesPerRow);
		}

		public static int GetRightTileIdx(int zoom, Extent mercatorBBox)
		{
			int tilesPerRow = NumTilesWide(zoom);
			return (int)Math.Floor((mercatorBBox.UpperRight.X + MERCATOR_EDGE) / (2 * MERCATOR_EDGE) * tilesPerRow);
		}
		
		public static int GetTopTileIdx(int zoom, Extent mercatorBBox)
		{
			int tilesPerCol = NumTilesWide(zoom);
			double ur_y = mercatorBBox.UpperRight.Y;
			// Tile rows count downward from the top, so y is measured from the top edge; y =
			// MERCATOR_EDGE gives row 0.
			return (int)Math.Floor((MERCATOR_EDGE - ur_y) / (2 * MERCATOR_EDGE) * tilesPerCol);
		}
		
		public static int GetBotTileIdx(int zoom, Extent mercatorBBox)
		{
			// The grid is square, so the column count equals the row count.
			int tilesPerCol = NumTilesWide(zoom);
			double lr_y = mercatorBBox.LowerRight.Y;
			return (int)Math.Floor((MERCATOR_EDGE - lr_y) / (2 * MERCATOR_EDGE) * tilesPerCol);
		}

		public static int NumTilesWide(int zoom)
		{
			// Rounding guards against Pow returning a value just below the exact power of two
			// before the int cast; zoom 3 gives 8.
			return (int)Math.Round(Math.Pow(2, zoom));
		}

		public static Extent GetTileMercatorBBox(int zoom, int tileX, int tileY)
		{
			int tiles = NumTilesWide(zoom);
			double left =  GetLeftMercCoord(tiles, tileX); 
			double right =  GetRightMercCoord(tiles, tileX);
			double top =  GetTopMercCoord(tiles, tileY); 
			double bot = GetBotMercCoord(tiles, tileY);
			// Extent takes left, right, bottom, top in that order; tile 0,0 at zoom 0 spans the
			// whole world.
			return new Extent(left, right, bot, top);
		}

		private static double GetLeftMercCoord(int tilesPerEdge, int tileX)
		{
			double ratio = (double)tileX / tilesPerEdge;
			return - MERCATOR_EDGE + (2 * MERCATOR_EDGE) * ratio;
		}

		private static double GetRightMercCoord(int tilesPerEdge, int tileX)
		{
			return GetLeftMercCoord(tilesPerEdge, tileX + 1);
		}

		private static double GetTopMercCoord(int tilesPerEdge, int tileY)
		{
			double ratio = (double)tileY / tilesPerEdge;
			return MERCATOR_EDGE - ((2 * MERCATOR_EDGE) * ratio);
		}

		private static double GetBotMercCoord(int tilesPerEdge, int tileY)
		{
			return GetTopMercCoord(tilesPerEdge, tileY + 1);
		}
		
		public static double GetTileSize(int zoom)
		{
			int tiles = NumTilesWide(zoom);
			// Tile width in meters is the full world width divided by the tile count; zoom 0 gives
			// 2 * MERCATOR_EDGE, about 40075016.69.
			double tileSize = MERCATOR_EDGE / (tiles / 2.0);

			return tileSize;
		}

		public static double GetCellSize(int zoom)
		{
			double tileSize = GetTileSize(zoom);
			// Meters per pixel for a 256 pixel tile; zoom 0 gives about 156543.03.
			return (tileSize / TileHeight);
			
		}
	
		#endregion
	}

}
