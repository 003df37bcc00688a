/*
 * Serves a TIFF as integer tiles, with one tile provider for each TIFF directory, treated as a
 * pyramid level. All providers share one ConvertToIntegerTiffReader, one lock object and one tile
 * cache. The TiffFile is opened only to build the providers and is closed afterwards, while the
 * reader stays open until Dispose.
 */
using System;
using System.IO;
using Geospatial.Rasters;
using Geospatial.PairedData;
using TiffAssist;
using TiffBinaryReader;
using Utility.Memory;

namespace Geospatial.IO
{
	public class IntegerTiffDataSource : TiffDataSource<int>, IDisposable
	{
		private readonly ConvertToIntegerTiffReader _reader = null;
		public override ICacheManager<Tuple<int, int>, int[]> CacheManager => _cacheManager;

		public override ITileProvider<int>[] PyramidLevel { get; protected set; }

		private ICacheManager<Tuple<int, int>, int[]> _cacheManager = null; 

		public IntegerTiffDataSource(string filename)
		{
			_reader = new ConvertToIntegerTiffReader(filename);
			using (TiffFile tbr = new TiffFile(filename))
			{
				Initialize(tbr);
			}
		}

		public static IntegerTiffDataSource TryLoad(string filename)
		{
			if (!ValidateFile(filename))
			{
				return null;
			}

			return new IntegerTiffDataSource(filename);
		}

		/// <summary>
		/// Only checks that the path exists; the file's contents are not inspected here.
		/// </summary>
		private static bool ValidateFile(string filename)
		{
			if (!File.Exists(filename))
			{
				return false;
			}

			return true;
		}

		private void Initialize(TiffFile tbr)
		{
			// Each cached entry is sized as its array length times four.
			_cacheManager= new CacheManager<Tuple<int, int>, int[]>(x => x.Length * 4);
			PyramidLevel = new ITileProvider<int>[tbr.Directories.Count];

			object readerLock = new object();
			for (int i = 0; i < PyramidLevel.Length; i++)
			{
				int iTmp = i;
				// Cache keys pair the level with the tile index, so tile 0 of level 1 and tile 0
				// of level 2 do not collide; iTmp binds each lambda to its own level rather than
				// to the loop variable.
				Func<int, Tuple<int, int>> keySel = tIdx => new Tuple<int, int>(iTmp, tIdx);
				PyramidLevel[i] = new IntegerTiffTileProvider(tbr.Directories[iTmp], _reader, readerLock, _cacheManager.GetView(keySel));
			}
		}

		#region IDisposable Support
		private bool _disposedValue = false; // To detect redundant calls


		protected virtual void Dispose(bool disposing)
		{
			if (!_disposedValue)
			{
				if (disposing)
				{
					_reader.Dispose();
				}

				_disposedValue = true;
			}
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}
		#endregion

		internal sealed class IntegerTiffTileProvider : TiffTileProvider<int>
		{
			private readonly ConvertToIntegerTiffReader _reader;
			private readonly object _lock;

			/// <summary>
			/// All reads go through one shared reader and are serialized by a common lock.
			/// </summary>
			public override bool CanReadTilesInParallel => false;

			public IntegerTiffTileProvider(TiffDirectory td, ConvertToIntegerTiffReader reader, object readerLock, ICacheManager<int, int[]> tileCache) : base(td, tileCache)
			{
				_reader = reader;
				_lock = readerLock;
				// Zero is the NoData value and is passed as the fill value to GetTileFillOOB.
				NoDataValue = 0;
			}
			
			protected override void ReadTileInternal(int pyramidLevel, int tileIdx, ref int[] data)
			{
				lock (_lock)
				{
					_reader.GetTileFillOOB(pyramidLevel, tileIdx, NoDataValue.GetValueOrDefault(), ref data);
				}
			}
		}
	}
}
