/*
 * Adds a time axis to a banded HDF5 raster source. Both constructors let the base class set up
 * file access first, then read the Times attribute once through UseReader and parse it into Times.
 * A dataset without that attribute throws during construction.
 */
using System;
using System.Collections.Generic;
using Geospatial.PairedData;
using Geospatial.Rasters;
using H5Assist;
using Utility.Extensions;
using Utility.Progress;
using Utility.Units;

namespace Geospatial.IO
{
	public class H5TimeSeriesRasterDataSource<T> :
		H5BandedRasterDataSource<T>, ITimeSeriesRasterDataSource<T>
		where T : struct, IEquatable<T>
	{
		/// <summary>
		/// Equals H5RasterWriter.Attributes.Times, the name the writer stores the times under.
		/// </summary>
		public const string DefaultTimeAttributeName = "Times";

		public IReadOnlyList<DateTime> Times { get; private set; }

		public H5TimeSeriesRasterDataSource(H5Reader hr, string datasetName) : base(hr, datasetName)
		{
			Init();
		}

		public H5TimeSeriesRasterDataSource(string filename, string datasetName, bool keepOpen = true) 
			: base(filename, datasetName, keepOpen)
		{
			Init();
		}

		private void Init()
		{
			UseReader(ReadMetadata);
		}

		private void ReadMetadata(H5Reader hr)
		{
			if (!hr.ExistsAsAttribute(_datasetName, DefaultTimeAttributeName))
			{
				throw new Exception($"Attribute {H5RasterWriter.Attributes.Times} does not exist on {_datasetName}");
			}

			string[] times = null;
			hr.ReadAttribute(_datasetName, DefaultTimeAttributeName, ref times);

			Times = Time.TryParseFormattedDateTimes(times).AsReadOnly();
		}
	}
}
