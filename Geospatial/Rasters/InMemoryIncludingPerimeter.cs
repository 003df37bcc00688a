/*
 * Supplies a small row-plus-weight value type, a helper that pulls edge strips out of tiles stored
 * row by row, and a float raster held in memory that hands resampling to RasterOperations over its
 * own cell array. TileInfo keeps tile dimensions, and each edge getter copies one row or column of
 * a tile into a new array.
 */
using Geospatial.Vectors;
using System;
using System.Collections.Generic;

namespace Geospatial.Rasters {
	/// <summary>
	/// A struct holding row index and fractional weight.
	/// </summary>
	public struct RasterRow {
		public int Index;
		public float Fraction;
		public RasterRow(int index, float fraction) {
			Index = index;
			Fraction = fraction;
		}
	}

	/// <summary>
	/// Basic set of information about a raster for accessing.
	/// </summary>
	public class TileInfo
	{
		private int TileHeight;
		private int TileWidth;
		private int NumTilesTall;
		private int NumTilesWide;

		public TileInfo (int tileHeight, int tileWidth, int numTilesTall, int numTilesWide)
		{
			this.TileHeight = tileHeight;
			this.TileWidth = tileWidth;
			this.NumTilesTall = numTilesTall;
			this.NumTilesWide = numTilesWide;
		}

		public float[] GetTop(float[] tile)
		{
			var ret = new float[TileWidth];
			// BlockCopy offsets and counts are in bytes, not elements, so the row width is
			// multiplied by sizeof(float).
			Buffer.BlockCopy(tile, 0, ret, 0, TileWidth*sizeof(float));
			return ret;
		}

		public float[] GetBottom(float[] tile)
		{
			var ret = new float[TileWidth];
			// The last row starts at element (TileHeight - 1) * TileWidth; for a tile 4 tall and 3
			// wide that is element 9, or byte 36.
			Buffer.BlockCopy(tile, (TileHeight - 1)*TileWidth*sizeof(float), ret, 0, TileWidth*sizeof(float));
			return ret;
		}

		public float[] GetLeft(float[] tile)
		{
			var ret = new float[TileHeight];
			for (int y = 0; y < ret.Length; y++) {
				// Row y begins at y * TileWidth, so the first cell of each row forms the left
				// edge.
				ret[y] = tile[y*TileWidth];
			}
			return ret;
		}

		public float[] GetRight(float[] tile)
		{
			var ret = new float[TileHeight];
			// The right edge is the last cell of each row: for width 3, row 0 gives index 2 and
			// row 1 gives index 5.
			for (int y = 0; y < ret.Length; y++)
				ret [y] = tile [(y + 1) * TileWidth-1];
			return ret;
		}
	}
	/// <summary>
	/// In-memory raster with perimeter.
	/// </summary>
	public class InMemoryRasterWithPerimeter : 
    IRaster<float>,
    IResample<float>,
    ISurface<float>,
    IRasterDefinition
	{
		public float? NoDataValue => -9999;

		private readonly float[] _data;
		public RasterDefinition RasterDefinition { get; }

		public Extent ValidExtent => RasterDefinition.Extent;

		public InMemoryRasterWithPerimeter(RasterDefinition def, float[] data,
			float[] left, float[] right, float[] bot, float[] top,
			float ul, float ur, float ll, float lr)
		{
            // The flat cell array must hold exactly one value per cell of the definition.
            if (def == null || data == null || data.Length != def.CellCount) {
				throw new ArgumentException("Data/RasterDefinition mismatch.");
			}
			this.RasterDefinition = def;
			_data = data;
			throw new NotSupportedException ();
		}

		public void Resample(ResampleArgs args, ref float[] outData)
		{
			// Resampling works straight on the stored array through the shared routine.
			RasterOperations.Resample(RasterDefinition, _data, args, ref outData);
		}

		public float SamplePoint(Vectors.Point query)
		{
			throw new NotSupportedException ();
		}

		public float[] SamplePoints(IList<Vectors.Point> points)
		{
			throw new NotSupportedException ();
		}

		public PairedData.IProfile<float> CutLine(Polyline pl, InterpolationMode mode)
		{
			throw new NotSupportedException ();
		}

		public PairedData.IProfile<float>[] CutLines(IList<Polyline> lines, InterpolationMode mode)
		{
			throw new NotSupportedException ();
		}
	}
}
