/*
 * Writes rasters into two-dimensional extendible HDF5 datasets, one row per profile (band or time
 * step) and one column per cell, and checks and opens such datasets for reading. Each writer
 * creates the dataset, writes the NoData attribute and signs it with SignRaster before opening it
 * to add rows. Time-series writers add the Times attribute after the rows. The validators look up
 * the same attribute names from Attributes: they require a Sequential storage configuration, a
 * raster definition whose cell count equals the column count and, for time series, one Times entry
 * per row. The TryRead methods run these checks before building data sources, and separate helpers
 * write and locate a column-chunked transposed copy.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using H5Assist;
using H5Assist.Identifiers;
using Geospatial.Rasters;
using Geospatial.PairedData;
using Utility.Progress;
using Utility.Units;

namespace Geospatial.IO
{
    public static class H5RasterWriter
    {
	    /// <summary>
	    /// Readers here look attributes up by these exact strings, so a dataset written under a
	    /// different name or value fails validation.
	    /// </summary>
	    public static class Attributes
	    {
		    public const string NoData = nameof(NoData);

		    public const string TimeSeriesDataType = "Time Series Data Type";

		    /// <summary>
		    /// Holds the name of the time unit that rates are divided by; it is written only when
		    /// the rasterizer has a TimeDenominator, and readers fall back to hours when it is
		    /// absent.
		    /// </summary>
		    public const string RateTimeDenominator = "Rate Time Units";

		    public const string Times = "Times";

		    public const string StorageConfiguration = "Storage Configuration";

		    /// <summary>
		    /// IsValidBandedRasterDataSource requires this value, so datasets marked Tiled are
		    /// rejected there and are detected by IsTiledConfig instead.
		    /// </summary>
		    public const string StorageConfig_Sequential = "Sequential";

		    public const string StorageConfig_Tiled = "Tiled";

		    public const string GUID = "GUID";

		    public const string Version = "Version";
	    }

		#region Writing to file 

		/// <summary>
		/// Wraps the H5Writer overload in a writer for the file and disposes that writer once the
		/// raster is written.
		/// </summary>
		public static void WriteBandedRaster<T>(string filename, IBandedRaster<T> raster, string dataset, T? replaceNoDataValue = null, ProgressReporter prog = null)
			where T : struct, IEquatable<T>
	    {
		    using (H5Writer hw = new H5Writer(filename))
		    {
				WriteBandedRaster(hw, raster, dataset, replaceNoDataValue, prog);
			}
	    }

	    public static void WriteBandedRaster<T>(H5Writer hw, IBandedRaster<T> raster, string dataset,
		    T? replaceNoDataValue = null, ProgressReporter prog = null) where T : struct, IEquatable<T>
	    {
		    // A null reporter is replaced so the later progress and message calls need no null
		    // checks.
		    prog = prog ?? ProgressReporter.None();
		    int len = raster.RasterDefinition.CellCount;
		    // The chunk shape is derived from the full profiles-by-cells size; its two entries
		    // become the row and column chunk sizes of the dataset.
		    var chunk = H5Writer.OptimalChunking<T>(raster.ProfileCount, len);

		    hw.Create2dExtendibleDataset<T>(dataset, (int)chunk[0], (int)chunk[1]);
		    // Becomes true only when the raster has a NoData value and a replacement is given; if
		    // the source has no NoData value, the replacement is ignored.
		    bool canReplace = false;

		    #region Signing the file as Geospatial.IO H5 Raster

			// No NoData attribute is written when the raster has none.
			if (raster.NoDataValue.HasValue)
			{
				if (replaceNoDataValue.HasValue)
				{
					// The attribute records the replacement so that it matches the values
					// substituted into each profile below.
					WriteNoData(hw, dataset, replaceNoDataValue.Value);
					canReplace = true;
					prog.ReportMessage($"Replacing NoData value: {raster.NoDataValue.Value} to {replaceNoDataValue.Value}",
						MessageType.Warning);
				}
				else
				{
					WriteNoData(hw, dataset, raster.NoDataValue.Value);
				}
			}

			// Sign the dataset as a band raster
			SignRaster(hw, dataset, raster.RasterDefinition);
		    #endregion

			// Rows are written through this handle, which is disposed after the last profile.
			using (var dset = hw.OpenDataset(dataset))
		    {
			    // Both paths apply the NoData replacement to each profile before it is written.
			    if (raster.CanResampleInParallel)
			    {
				    // Set the extent to support writing "out of order"
				    hw.SetExtent(dset, new[] { raster.ProfileCount, raster.RasterDefinition.CellCountLong });

				    // Each worker thread gets its own cell buffer, so concurrent GetProfile calls
				    // never fill the same array.
				    ThreadLocal<T[]> tlBuffer =
					    new ThreadLocal<T[]>(() => new T[raster.RasterDefinition.CellCount]);

				    hw.WriteParallelByRow(dset, (pfIdx) =>
				    {
					    T[] buffer = tlBuffer.Value;
					    raster.GetProfile(pfIdx, ref buffer);
					    if (canReplace)
					    {
						    Utility.Buffers.ReplaceValue(buffer, raster.NoDataValue.Value, replaceNoDataValue.Value);
					    }
					    return buffer;
				    }, prog);
				    // Returning here keeps the sequential loop below from writing the profiles a
				    // second time.
				    return;
			    }

			    // The variable starts null and is passed by ref on every pass, so GetProfile can
			    // supply the array it fills.
			    T[] tmp = null;

			    for (int pfIdx = 0; pfIdx < raster.ProfileCount; pfIdx++)
			    {
					raster.GetProfile(pfIdx, ref tmp);

				    if (canReplace)
				    {
					    Utility.Buffers.ReplaceValue(tmp, raster.NoDataValue.Value, replaceNoDataValue.Value);
				    }

				    // Rows are added one per profile, in index order.
				    hw.AddRow(dset, tmp);
					// Percent complete: with 4 profiles, finishing index 2 reports (int)(100 *
					// 3/4) = 75.
					prog.ReportProgress((int)(100 * ((float)(pfIdx + 1) / raster.ProfileCount)));
			    }

		    }
		}

	    /// <summary>
	    /// Writes the bands first so the dataset exists, then adds the Times attribute. It does not
	    /// write the TimeSeriesDataType attribute that TryReadAccumulatedRaster reads.
	    /// </summary>
	    public static void WriteTimeSeriesRaster<T>(H5Writer hw, ITimeSeriesRaster<T> raster, string dataset, T? replaceNoDataValue = null,
		    ProgressReporter prog = null) where T : struct, IEquatable<T>
	    {
			WriteBandedRaster(hw, raster, dataset, replaceNoDataValue, prog);
			WriteTimesAttribute(hw, dataset, raster.Times);
	    }

	    public static void WriteNoData<T>(H5Writer hw, string dataset, T noData)
	    {
		    hw.WriteAttribute(dataset, Attributes.NoData, noData);
	    }

	    public static void WriteAccumulatedRaster<T>(string filename, string dataset,
		    IAccumulatedRasterizer<T> rasterizer, TimeSeriesDataType desiredWriteType, T? replaceNoDataValue = null,
		    ProgressReporter prog = null) where T : struct, IEquatable<T>
	    {
			using (H5Writer hw = new H5Writer(filename))
			{
				WriteAccumulatedRaster(hw, dataset, rasterizer, desiredWriteType, replaceNoDataValue, prog);
			}
	    }

	    public static void WriteAccumulatedRaster<T>(H5Writer hw, string dataset, IAccumulatedRasterizer<T> rasterizer,
		    TimeSeriesDataType desiredWriteType, T? replaceNoDataValue = null, ProgressReporter prog = null)
		    where T : struct, IEquatable<T>
	    {
		    prog = prog ?? ProgressReporter.None();

		    // There is one row per time step, and the row count is taken from Times.
		    int pfCount = rasterizer.Times.Count;
		    int len = rasterizer.RasterDefinition.CellCount;
		    var chunk = H5Writer.OptimalChunking<T>(pfCount, len);

		    hw.Create2dExtendibleDataset<T>(dataset, (int)chunk[0], (int)chunk[1]);
		    bool canReplace = false;

			if (rasterizer.NoDataValue.HasValue)
			{
				// NoData replacement is turned off when writing Amount (running total) data, even if a replacement
				// value was given.
				if (replaceNoDataValue.HasValue && desiredWriteType != TimeSeriesDataType.Amount)
				{
					WriteNoData(hw, dataset, replaceNoDataValue.Value);
					prog.ReportMessage($"Replacing NoData value: {rasterizer.NoDataValue.Value} to {replaceNoDataValue.Value}", MessageType.Warning);
					canReplace = true;
				}
				else
				{
					WriteNoData(hw, dataset, rasterizer.NoDataValue.Value);
				}
			}

			// Sign the dataset as a band raster
			SignRaster(hw, dataset, rasterizer.RasterDefinition);
			using (var dset = hw.OpenDataset(dataset))
			{
				T[] tmp = null;
				// SampleAsDataType hands back each sampled profile with its index. When replacing,
				// ArrayCopyAll writes the substituted values into tmp, which is shared across
				// calls, rather than into data.
				rasterizer.SampleAsDataType(desiredWriteType, (pfIdx, data) =>
				{
					if (canReplace)
					{
						Utility.Buffers.ArrayCopyAll(data, ref tmp, rasterizer.NoDataValue.Value, replaceNoDataValue.Value);
					}

					// When replacing, the copy in tmp is what gets stored; otherwise data itself.
					hw.AddRow(dset, canReplace ? tmp : data);
					prog.ReportProgress((int)(100 * ((float)(pfIdx + 1) / pfCount)));
				});
			}

			// Add the time series attributes
			WriteTimesAttribute(hw, dataset, rasterizer.Times);
			// Times and this enum are written after the rows; readers use the enum to rebuild the
			// rasterizer through AsAccumulatedRasterizer.
			hw.WriteEnum(dataset, Attributes.TimeSeriesDataType, desiredWriteType);

			if (rasterizer.TimeDenominator != null)
			{
				hw.WriteAttribute(dataset, Attributes.RateTimeDenominator, rasterizer.TimeDenominator.Name);
			}

		}

		private static void WriteTimesAttribute(H5Writer hw, string dataset, IEnumerable<DateTime> times)
		{
			// Times are stored in sequence order as fixed-format strings with second precision and
			// no offset; the validators only check their count against the row count.
			string[] stimes = times
				.Select(dt => dt.ToString("yyyy-MM-dd HH:mm:ss"))
				.ToArray();

			hw.WriteAttribute<string>(dataset, Attributes.Times, stimes);
		}

		/// <summary>
		/// Readers require StorageConfiguration to equal Sequential (Tiled for the tiled writer)
		/// and the stored raster definition to match the column count; a new GUID is made on every
		/// write.
		/// </summary>
		internal static void SignRaster(H5Writer hw, string dataset, RasterDefinition rasterDef, bool tiled = false)
		{
			// The raster definition is stored under the Raster prefix, the same prefix
			// TryReadRasterDefinition uses in IsValidBandedRasterDataSource.
			HDF5VectorReader.WriteAttribute(hw, dataset, rasterDef, "Raster");
			hw.WriteAttribute(dataset, Attributes.StorageConfiguration, tiled ? Attributes.StorageConfig_Tiled : Attributes.StorageConfig_Sequential);
			hw.WriteAttribute(dataset, Attributes.GUID, Guid.NewGuid().ToString());
			hw.WriteAttribute(dataset, Attributes.Version, "1.0");
		}

		#endregion

		#region Reading from file
		/// <summary>
		/// Returns false when the attribute is missing as well as when it holds any value other
		/// than Tiled.
		/// </summary>
		public static bool IsTiledConfig(H5Reader hr, string dataset)
		{
			string storageConfig = string.Empty;
			return hr.TryReadAttributeScalar(dataset, Attributes.StorageConfiguration, ref storageConfig)
				&& storageConfig == Attributes.StorageConfig_Tiled;
		}

		/// <summary>
		/// Checks run in order and stop at the first failure, which is reported as a warning: the
		/// dataset exists, it has two dimensions, StorageConfiguration is present and equal to
		/// Sequential, the raster definition is readable, and its cell count equals the column
		/// count. Any exception thrown while reading is reported and turned into false.
		/// </summary>
		public static bool IsValidBandedRasterDataSource(H5Reader hr, string dataset, ProgressReporter errMessages = null)
		{
			errMessages = errMessages ?? ProgressReporter.None();

			try
			{
				
				if (!hr.ExistsAsDataset(dataset))
				{
					errMessages.ReportMessage($"{dataset} does not exist.", MessageType.Warning);
					return false;
				}

				long[] dims = hr.GetDatasetDimensions(dataset);
				if (dims.Length != 2)
				{
					errMessages.ReportMessage($"{dataset} has incorrect dimensions.", MessageType.Warning);
					return false;
				}

				if (!hr.ExistsAsAttribute(dataset, Attributes.StorageConfiguration))
				{
					errMessages.ReportMessage($"{dataset} missing required attribute '{Attributes.StorageConfiguration}'.", MessageType.Warning);
					return false;
				}

				string storageConfig = string.Empty;
				hr.ReadAttributeScalar(dataset, Attributes.StorageConfiguration, ref storageConfig);
				if (storageConfig != Attributes.StorageConfig_Sequential)
				{
					errMessages.ReportMessage($"{dataset} has invalid value for required attribute '{Attributes.StorageConfiguration}': {storageConfig}", MessageType.Warning);
					return false;
				}

				var rasterDef = HDF5VectorReader.TryReadRasterDefinition(hr, dataset, "Raster");

				if (rasterDef == null)
				{
					errMessages.ReportMessage($"{dataset} has invalid RasterDefinition attributes.", MessageType.Warning);
					return false;
				}

				// Each row holds one value per cell, so dims[1] must equal CellCount; a definition
				// of 5000 cells fails against a 4999-column dataset.
				if (rasterDef.CellCount != dims[1])
				{
					errMessages.ReportMessage($"{dataset} specified Raster has incorrect number of cells.", MessageType.Warning);
					return false;
				}

				return true;
			}
			catch (Exception ex)
			{
				errMessages.ReportMessage($"Dataset {dataset} encountered fatal error: {ex.Message}", MessageType.Warning);
				return false;
			}
		}

		public static bool IsValidTimeSeriesRasterDataSource(H5Reader hr, string dataset, ProgressReporter errMessages = null)
		{
			errMessages = errMessages ?? ProgressReporter.None();

			try
			{
				// The banded checks run first, and their failure messages go to the same reporter.
				if (!IsValidBandedRasterDataSource(hr, dataset, errMessages))
				{
					return false;
				}

				if (!hr.ExistsAsAttribute(dataset, Attributes.Times))
				{
					errMessages.ReportMessage($"{dataset} has no valid '{Attributes.Times}' attribute.",
						MessageType.Warning);
					return false;
				}

				string[] times = null;
				hr.ReadAttribute(dataset, Attributes.Times, ref times);
				// There must be one time per row: a dataset of 24 profiles needs exactly 24
				// entries.
				if (times.Length != hr.GetDatasetDimensions(dataset)[0])
				{
					errMessages.ReportMessage($"{dataset} has an invalid '{Attributes.Times}' attribute (wrong length).",
						MessageType.Warning);
					return false;
				}

				return true;
			}
			catch (Exception ex)
			{
				errMessages.ReportMessage($"Unknown error reading {dataset}: {ex.Message}", MessageType.Warning);
				return false;
			}
		}

	    public static H5BandedRasterDataSource<T> TryReadBandedRaster<T>(H5Reader hr, string dataset,
		    ProgressReporter errMessages = null) where T : struct, IEquatable<T>
	    {
		    errMessages = errMessages ?? ProgressReporter.None();

		    if (!IsValidBandedRasterDataSource(hr, dataset, errMessages))
		    {
			    return null;
		    }

		    return new H5BandedRasterDataSource<T>(hr, dataset);
	    }

	    public static H5TimeSeriesRasterDataSource<T> TryReadTimeSeriesRaster<T>(H5Reader hr, string dataset,
		    ProgressReporter errMessages = null) where T : struct, IEquatable<T>
	    {
		    errMessages = errMessages ?? ProgressReporter.None();

		    if (!IsValidTimeSeriesRasterDataSource(hr, dataset, errMessages))
		    {
			    return null;
		    }

		    return new H5TimeSeriesRasterDataSource<T>(hr, dataset);
		}

		/// <summary>
		/// The reader is used only for validation and is closed before the data source opens the
		/// file itself by name.
		/// </summary>
		public static H5BandedRasterDataSource<T> TryReadBandedRaster<T>(string filename, string dataset,
			bool keepFileHandleOpen, ProgressReporter errMessages = null) where T : struct, IEquatable<T>
		{
			errMessages = errMessages ?? ProgressReporter.None();

			if (!File.Exists(filename))
			{
				errMessages.ReportMessage("File does not exist: " + filename, MessageType.Warning);
				return null;
			}

			using (H5Reader hr = new H5Reader(filename))
			{
				if (!IsValidBandedRasterDataSource(hr, dataset, errMessages))
				{
					return null;
				}
			}

			return new H5BandedRasterDataSource<T>(filename, dataset, keepFileHandleOpen);
		}

		public static H5TimeSeriesRasterDataSource<T> TryReadTimeSeriesRaster<T>(string filename, string dataset,
			bool keepFileHandleOpen, ProgressReporter errMessages = null) where T : struct, IEquatable<T>
		{
			errMessages = errMessages ?? ProgressReporter.None();

			if (!File.Exists(filename))
			{
				errMessages.ReportMessage("File does not exist: " + filename, MessageType.Warning);
				return null;
			}

			using (H5Reader hr = new H5Reader(filename))
			{
				if (!IsValidTimeSeriesRasterDataSource(hr, dataset, errMessages))
				{
					return null;
				}
			}

			return new H5TimeSeriesRasterDataSource<T>(filename, dataset, keepFileHandleOpen);
		}

		/// <summary>
		/// Opens the file twice: once inside TryReadTimeSeriesRaster with keepFileHandleOpen false,
		/// and again here to read the data type and rate units. A TimeSeriesDataType that cannot be
		/// read yields null; missing rate units fall back to hours.
		/// </summary>
		public static IAccumulatedRasterizer<float> TryReadAccumulatedRaster(string filename, string dataset,
			ProgressReporter errMessages = null)
		{
			errMessages = errMessages ?? ProgressReporter.None();

			var hyet = TryReadTimeSeriesRaster<float>(filename, dataset, false, errMessages);
			if (hyet == null)
			{
				return null;
			}

			// This is a placeholder only; TryReadEnum must succeed before the value is used.
			TimeSeriesDataType tsType = default(TimeSeriesDataType);
			Time rateTimeUnits = null;
			using (H5Reader hr = new H5Reader(filename))
			{
				if (!hr.TryReadEnum(dataset, Attributes.TimeSeriesDataType, ref tsType))
				{
					errMessages.ReportMessage($"Could not parse TimeSeriesDataType from {dataset}: {Attributes.TimeSeriesDataType}", MessageType.Warning);
					return null;
				}

				rateTimeUnits = TryParseRateTimeUnits(hr, dataset, Time.Hours);
			}

			return hyet.AsTimeSeriesRasterizer().AsAccumulatedRasterizer(tsType, rateTimeUnits);
		}

		public static IAccumulatedRasterizer<float> TryReadAccumulatedRaster(H5Reader hr, string dataset,
			ProgressReporter errMessages = null)
		{
			errMessages = errMessages ?? ProgressReporter.None();

			var hyet = TryReadTimeSeriesRaster<float>(hr, dataset, errMessages);
			if (hyet == null)
			{
				return null;
			}

			TimeSeriesDataType tsType = default(TimeSeriesDataType);
			if (!hr.TryReadEnum(dataset, Attributes.TimeSeriesDataType, ref tsType))
			{
				errMessages.ReportMessage($"Could not parse TimeSeriesDataType from {dataset}: {Attributes.TimeSeriesDataType}", MessageType.Warning);
				return null;
			}

			var rateTimeUnits = TryParseRateTimeUnits(hr, dataset, Time.Hours);
			return hyet.AsTimeSeriesRasterizer().AsAccumulatedRasterizer(tsType, rateTimeUnits);
		}

		/// <summary>
		/// Returns fallbackValue when the attribute is absent, empty or not parsable by
		/// Time.TryParse; a missing attribute reads as an empty string, so callers passing
		/// Time.Hours get hours.
		/// </summary>
		private static Time TryParseRateTimeUnits(H5Reader hr, string dataset, Time fallbackValue)
		{
			string rateTimeUnits = hr.TryReadStringAttributeScalar(dataset, Attributes.RateTimeDenominator, "");

			Time attempt = fallbackValue;
			if (!string.IsNullOrEmpty(rateTimeUnits))
			{
				Time parsed = Time.TryParse(rateTimeUnits);
				if (parsed != null)
				{
					attempt = parsed;
				}
			}

			return attempt;
		}

		public static void OptimizeForVerticalReading<T>(string filename, string rasterDataset, ProgressReporter prog = null)
			where T : struct, IEquatable<T>
	    {
		    using (H5Writer hw = new H5Writer(filename))
		    {
				OptimizeForVerticalReading<T>(hw, rasterDataset, prog);
		    }
	    }

		/// <summary>
		/// Writes a transposed copy of the dataset, chunked by column, under the Vertical name,
		/// then copies the source's attributes onto it. The source must exist, and its dimensions
		/// are cast to int.
		/// </summary>
		public static void OptimizeForVerticalReading<T>(H5Writer hw, string rasterDataset, ProgressReporter prog = null)
			where T : struct, IEquatable<T>
		{
			prog = prog ?? ProgressReporter.None();
			if (!hw.ExistsAsDataset(rasterDataset))
			{
				throw new ArgumentException($"{rasterDataset} not found in {hw.Filename}");
			}

			long[] dims = hw.GetDatasetDimensions(rasterDataset);
			var rows = (int)dims[0];
			var cols = (int)dims[1];

			int chunk = H5Reader.ColumnChunkSize(rows, cols, 1048576, 4);
			string outName = GetDefaultVerticalDatasetName(rasterDataset);

			hw.TransposeToColumnChunking<T>(rasterDataset, hw, outName, chunk, prog);
			hw.CopyAttributesTo(hw, rasterDataset, outName);
		}

		/// <summary>
		/// Returns the vertical copy's name only when both the source and the copy exist, and an
		/// empty string otherwise; for example, Depth gives Depth (Vertical).
		/// </summary>
		public static string TryGetVerticalDataset(H5Reader hr, string rasterDataset)
		{
			if (!hr.ExistsAsDataset(rasterDataset))
			{
				return string.Empty;
			}

			string outName = GetDefaultVerticalDatasetName(rasterDataset);
			if (!hr.ExistsAsDataset(outName))
			{
				return string.Empty;
			}

			return outName;
		}

		public static string GetDefaultVerticalDatasetName(string dataset) => dataset + " (Vertical)";

		/// <summary>
		/// Overview levels of a tiled dataset sit in this group as datasets named 1, 2, ... (coarser
		/// with each number).
		/// </summary>
		public static string GetDefaultOverviewGroupName(string dataset) => dataset + " (Overviews)";

		/// <summary>
		/// The group name and level number are joined with a slash: group X (Overviews) with level
		/// 2 gives X (Overviews)/2.
		/// </summary>
		public static string GetDefaultOverviewLevelName(string overviewGroup, int level) => overviewGroup + "/" + level;
		#endregion
	}
}
