/*
 * Converts raster files into tiled, compressed TIFF output with a full overview pyramid,
 * optionally clipping, reprojecting and rewriting cell values along the way. Both ConvertFile
 * overloads check the source and destination paths, open the source through RasterReader, wrap the
 * resulting IResample<T> in a chain of clip, reprojection and value transformers, settle on an
 * output RasterDefinition, and pass everything to ExportWithOverviews. That method lays out one
 * TIFF image per pyramid level, writes the base level from the resampler and builds each overview
 * from the written base. It adds location and projection through GDAL only after the file is
 * closed. If the ProgressReporter requests cancellation, the partial file is deleted instead of
 * georeferenced.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Numerics;
using Geospatial.GDALAssist;
using Geospatial.Rasters;
using Geospatial.Transformers;
using Geospatial.Vectors;
using H5Assist;
using Microsoft.Extensions.Logging;
using TiffBinaryReader;
using Utility;
using Utility.Extensions;
using Utility.Logging;
using Utility.Progress;


namespace Geospatial.IO
{
	/// <summary>
	/// Options read by both ConvertFile overloads; a null Extent, RasterDefinition or Projection
	/// field leaves that step to the source file's own values.
	/// </summary>
	public class RasterFileConverterConfig
	{
		/// <summary>
		/// Driver names a caller can put in SuggestedDriver; this file only hands the chosen string
		/// to RasterReader.TryGetBestRasterizer.
		/// </summary>
		public const string NativeDriver = "Native";
		public const string GDALDriver = "GDAL";

		public string SuggestedDriver;

		public static RasterFileConverterConfig Default() => new RasterFileConverterConfig();

		/// <summary>
		/// When false, ConvertFile throws if the destination already exists; when true, it deletes
		/// that file first.
		/// </summary>
		public bool OverwriteDestinationFile;

		/// <summary>
		/// Applied with ClipTo to the source resampler before any reprojection transformer is
		/// added.
		/// </summary>
		public Extent? SourceClip;

		/// <summary>
		/// Replaces the output grid outright, including one produced by reprojection; it is written
		/// with the destination projection as its metadata.
		/// </summary>
		public RasterDefinition? OverrideExportRaster = null;

		/// <summary>
		/// Used instead of the projection GDAL reads from the source, both for the reprojection
		/// check and as the output projection when DestinationProjection is null.
		/// </summary>
		public Projection? OverrideSourceProjection = null;

		/// <summary>
		/// When set and not equal to the source projection, both the data and the grid are
		/// reprojected; when null, the output keeps the source projection.
		/// </summary>
		public Projection? DestinationProjection = null;
	}

	/// <summary>
	/// Adds value-level steps that need floating-point arithmetic; only the floating-point
	/// ConvertFile overload reads these extra fields.
	/// </summary>
	public class InterpolatedRasterFileConverterConfig<T> : RasterFileConverterConfig
		where T : unmanaged, IBinaryFloatingPointIeee754<T>
	{
		/// <summary>
		/// Hides the base Default so callers get the derived config type with its extra fields.
		/// </summary>
		public new static InterpolatedRasterFileConverterConfig<T> Default() => new InterpolatedRasterFileConverterConfig<T>();


		/// <summary>
		/// Override the NoData value from the source file.
		/// </summary>
		public T? OverrideSourceNoData;

		/// <summary>
		/// Force the destination to have a specific NoData value. 
		/// </summary>
		public T? DestinationNoData;

		/// <summary>
		/// Multiplies every cell that does not equal the NoData value at that point in the chain;
		/// for example, a factor of 2 turns [5, -9999] into [10, -9999] when NoData is -9999.
		/// </summary>
		public T? ConvertScaleFactor;

		/// <summary>
		/// When set, values are rounded by RoundValueTransformer using this base and
		/// RoundingDigits; the log reports the step as 1 over base to the power of digits, so a
		/// base mapping to 2 with 3 digits is reported as 1/8.
		/// </summary>
		public RoundBase? RoundingBase;
		public int RoundingDigits;
	}



	public static class TiffExportEngine
	{
		private static readonly Microsoft.Extensions.Logging.ILogger _logger = LogHelper.GetLogger(nameof(TiffExportEngine));

		/// <summary>
		/// Writes the resampler over exportRdef into a multi-image TIFF: image 0 is the
		/// full-resolution base and images 1 to n are the levels from DefaultOverviews. The base
		/// must be written first because the overviews are built from the base tile writer, not
		/// from the resampler. Georeferencing is written by GDAL only after the TiffFileWriter is
		/// disposed, and only when the run was not cancelled.
		/// </summary>
		public static void ExportWithOverviews<T>(string destFilename,
																							IResample<T> resampler,
																							RasterDefinition exportRdef,
																							Projection? projectionMetadata = null, ProgressReporter? pr = null,
																							ParallelizationIntent intent = ParallelizationIntent.WeakParallelism)
			where T : unmanaged, IEquatable<T>
		{
			// A missing reporter becomes a no-op one, so later calls need no null checks.
			pr ??= ProgressReporter.None();

			var sw = Stopwatch.StartNew();
			// A resampler without NoData yields default(T), which is zero for every numeric type
			// handled below, and that value is declared as NoData for every image.
			var noData = resampler.NoDataValue.GetValueOrDefault();
			// One tag set per image, in write order: the base first with false as the third
			// argument, then each overview with true.
			var tags = new List<TagMetadata>
			{
				TagMetadata.ForWriting<T>((long)exportRdef.Cols, (long)exportRdef.Rows, false, noData)
			};

			// CreateFullPyramid asks for every level down to the coarsest; entry i of this list
			// becomes TIFF image i + 1.
			var overviews = exportRdef.DefaultOverviews(OverviewBehavior.CreateFullPyramid);
			for (var i = 0; i < overviews.Count; i++)
			{
				var ov = overviews[i];
				tags.Add(TagMetadata.ForWriting<T>((long)ov.Cols, (long)ov.Rows, true, noData));
			}

			// The tag list fixes the number and size of the images before any data is written, so
			// the writers must target indices 0 through overviews.Count.
			using (var f = new TiffFileWriter(destFilename, tags, System.IO.Compression.CompressionLevel.Optimal))
			{
				// Writer for image 0; it also serves as the tile source when the overviews are
				// built.
				var provider = new TiffTileWriter<T>(f, 0, exportRdef, noData);
				var writers = new List<TiffTileWriter<T>>();
				for (var i = 0; i < overviews.Count; i++)
				{
					writers.Add(new TiffTileWriter<T>(f, i + 1, overviews[i], noData));
				}

				pr.ReportMessage($"Exporting {Path.GetFileName(destFilename)}...");
				// Cancellation is checked only after the whole base level has been written.
				ExportEngine.Write(resampler, provider, ExportEngine.GetBaseLevelProgress(pr), intent);
				if (!pr.CancelRequested)
				{
					pr.ReportMessage("Creating Overviews...");
					// The overview builders need a concrete element type, so T is matched against
					// each supported type and the writers are recast, and those casts succeed
					// because T equals the tested type. Float and double go through
					// CreateOverviews with the parallelization intent, while the integer types use
					// CreateDiscreteOverviews without it.
					if (typeof(T) == typeof(float))
					{
						var p = provider as ITileProvider<float>;
						var ws = new List<TiffTileWriter<float>>();
						foreach (var w in writers)
						{
							ws.Add(w as TiffTileWriter<float>);
						}
						ExportEngine.CreateOverviews(p, ws, ExportEngine.GetAllOverviewProgress(pr), intent);
					}
					else if (typeof(T) == typeof(double))
					{
						var p = provider as ITileProvider<double>;
						var ws = new List<TiffTileWriter<double>>();
						foreach (var w in writers)
						{
							ws.Add(w as TiffTileWriter<double>);
						}
						ExportEngine.CreateOverviews(p, ws, ExportEngine.GetAllOverviewProgress(pr), intent);
					}
					else if (typeof(T) == typeof(byte))
					{
						var p = provider as ITileProvider<byte>;
						var ws = new List<TiffTileWriter<byte>>();
						foreach (var w in writers)
						{
							ws.Add(w as TiffTileWriter<byte>);
						}
						ExportEngine.CreateDiscreteOverviews(p, ws, ExportEngine.GetAllOverviewProgress(pr));
					}
					else if (typeof(T) == typeof(short))
					{
						var p = provider as ITileProvider<short>;
						var ws = new List<TiffTileWriter<short>>();
						foreach (var w in writers)
						{
							ws.Add(w as TiffTileWriter<short>);
						}
						ExportEngine.CreateDiscreteOverviews(p, ws, ExportEngine.GetAllOverviewProgress(pr));
					}
					else if (typeof(T) == typeof(int))
					{
						var p = provider as ITileProvider<int>;
						var ws = new List<TiffTileWriter<int>>();
						foreach (var w in writers)
						{
							ws.Add(w as TiffTileWriter<int>);
						}
						ExportEngine.CreateDiscreteOverviews(p, ws, ExportEngine.GetAllOverviewProgress(pr));
					}
					else if (typeof(T) == typeof(long))
					{
						var p = provider as ITileProvider<long>;
						var ws = new List<TiffTileWriter<long>>();
						foreach (var w in writers)
						{
							ws.Add(w as TiffTileWriter<long>);
						}
						ExportEngine.CreateDiscreteOverviews(p, ws, ExportEngine.GetAllOverviewProgress(pr));
					}
					else
					{
						// Any other element type throws here, after the base image has already
						// been written into the open file.
						throw new NotSupportedException($"Cannot export overviews for Type {typeof(T).Name} yet.");
					}

					pr.ReportProgress(100);
				}
			}
			
			// Reached after the writer is disposed, so the file is closed before deletion is
			// attempted; a failed delete is only reported, not thrown.
			if (pr.CancelRequested)
			{
				pr.ReportMessage("Operation Cancelled - Cleaning up.");
				if (Utility.Files.FileHelpers.TryDelete(destFilename, 1000))
				{
					pr.ReportMessage($"Cleanup successful: File deleted.");
				}
				else
				{
					pr.ReportMessage($"Could not delete {destFilename.InDoubleQuotes()}");
				}

				return;
			}

			// Location comes from exportRdef, the same grid the base image was sized from;
			// projection is set only when one was given.
			GDALRaster.SetLocation(destFilename, exportRdef);

			if (projectionMetadata != null)
			{
				GDALRaster.SetProjection(destFilename, projectionMetadata);
			}

			sw.Stop();
			pr.ReportMessage($"Finished in {sw.Elapsed}");
		}

		/// <summary>
		/// Converts the file from one format to another, possibly reprojecting in the process.
		/// </summary>
		/// <returns>A status of if the conversion was successful.</returns>
		public static OperationResult ConvertFile<T>(string sourceFilename, string destinationFilename, InterpolatedRasterFileConverterConfig<T> config,
																							ProgressReporter pr = null)
			where T : unmanaged, IBinaryFloatingPointIeee754<T>
		{
			// A missing source throws before the try block, so unlike later errors it is not
			// turned into a failed OperationResult.
			if (!File.Exists(sourceFilename)) throw new System.IO.FileNotFoundException(sourceFilename);

			if (config == null) config = InterpolatedRasterFileConverterConfig<T>.Default();
			pr ??= ProgressReporter.None();

			// This check also sits outside the try: an existing file without
			// OverwriteDestinationFile throws, and so does a failed delete.
			if (File.Exists(destinationFilename))
			{
				if (config.OverwriteDestinationFile)
				{
					pr.ReportMessage($"File {destinationFilename.InDoubleQuotes()} already exists, deleting...");
					File.Delete(destinationFilename);
				}
				else
				{
					throw new Exception($"File {destinationFilename.InDoubleQuotes()} already exists.");
				}
			}

			// Receives whatever the reader needs released; the finally block disposes it whether
			// the conversion succeeds or fails.
			IDisposable cleanup = null;
			try
			{
				// canFit later selects WeakParallelism when true and Single otherwise for the
				// export.
				var raster= RasterReader.TryGetBestRasterizer<T>(sourceFilename, out bool canFit, out cleanup, config.SuggestedDriver);

				if (raster == null) throw new Exception($"Could not find a suitable driver for source file {sourceFilename}");

				var rasterDef = raster.RasterDefinition;


				IResample<T> resampler = raster;
				// The NoData override wraps the raw reader first, so every later wrapper is built
				// over a resampler that reports the overridden value; the copy leaves cell values
				// unchanged.
				if (config.OverrideSourceNoData != null) resampler = new ConvertTypeResampler<T, T>(resampler, (from, to) => from.CopyTo(to), config.OverrideSourceNoData);

				if (config.SourceClip != null) resampler = resampler.ClipTo(config.SourceClip.Value);

				Projection sourceProjection;
				if (config.OverrideSourceProjection != null)
				{
					sourceProjection = config.OverrideSourceProjection;
				}
				else
				{
					sourceProjection = GDALRaster.GetProjection(sourceFilename);
				}

				var destProjection = config.DestinationProjection ?? sourceProjection;

				// The projection comparison runs only when a destination was given, checking
				// reference equality before IsEqual. On a mismatch, the resampler and the grid go
				// through the same ReprojectionTransformer so that data and extent agree.
				if (config.DestinationProjection != null)
				{
					if ((object)sourceProjection == destProjection || sourceProjection.IsEqual(destProjection))
					{
						pr.ReportMessage($"Projection matches destination (File will not reproject).");
					}
					else
					{
						pr.ReportMessage($"Projection does not match destination (File will be reprojected)");

						var transformer = new ReprojectionTransformer(sourceProjection, destProjection);
						resampler = resampler.WithTransformer(transformer);
						// A grid that cannot be transformed aborts the conversion, and the catch
						// below turns this into a failed result.
						if (!rasterDef.TryTransform(transformer, out var trdef)) throw new Exception("Reprojection error.");
						rasterDef = trdef;
					}
				}
				else
				{
					destProjection = sourceProjection;
				}


				// Applied after reprojection, so it wins over the transformed grid.
				if (config.OverrideExportRaster != null) rasterDef = config.OverrideExportRaster;

				if (config.ConvertScaleFactor != null)
				{
					var scale = config.ConvertScaleFactor.Value;
					// Cells equal to the NoData value handed to the transformer are skipped; with
					// no NoData, every cell is scaled.
					resampler = resampler.WithTransformer(new ActionValueTransformer<T>((data, ndv) =>
					{
						for (int i = 0; i < data.Length; i++)
							if (ndv == null || !data[i].Equals(ndv.Value)) data[i] *= scale;
					}));
				}

				if (config.RoundingBase != null)
				{
					// Rounding is added after scaling, so it applies to the scaled values.
					resampler = resampler.WithTransformer(new RoundValueTransformer<T>(config.RoundingBase.Value, config.RoundingDigits));
					pr.ReportMessage($"Rounding Output: (1/{Math.Pow(RoundingConverters.RoundBaseToInt(config.RoundingBase.Value), config.RoundingDigits)})");
				}

				// Runs last, so it sees values after scaling and rounding. srcNoData is captured
				// from the chain at this point, and cells equal to it are rewritten; for example,
				// source NoData -9999 and destination 0 turn [-9999, 3] into [0, 3]. With no
				// source NoData, values are copied unchanged but the output still declares
				// dstNoData.
				if (config.DestinationNoData != null)
				{
					var srcNoData = resampler.NoDataValue;
					var dstNoData = config.DestinationNoData.Value;
					resampler = new ConvertTypeResampler<T, T>(resampler, (from, to) =>
					{
						from.CopyTo(to);
						if (srcNoData != null) Utility.Buffers.ReplaceValue(to.Span, srcNoData.Value, dstNoData);
					}, dstNoData);
				}

				var sw = Stopwatch.StartNew();
				ExportWithOverviews(destinationFilename, resampler, rasterDef, destProjection, pr, canFit ? ParallelizationIntent.WeakParallelism : ParallelizationIntent.Single);
				sw.Stop();
				pr.ReportMessage($"Wrote {destinationFilename} in {sw.Elapsed}");

				// Converts the bool to an OperationResult; a cancelled export also returns
				// normally from ExportWithOverviews and reaches this line.
				return true;
			}
			catch (Exception e)
			{
				return OperationResult.Fail("Converting Raster file", e);
			}
			finally
			{
				cleanup?.Dispose();
			}

		}


		/// <summary>
		/// Converts the file from one format to another, possibly reprojecting in the process.
		/// </summary>
		/// <returns>A status of if the conversion was successful.</returns>
		public static OperationResult ConvertFile<T>(string sourceFilename, string destinationFilename, RasterFileConverterConfig config, ProgressReporter pr = null) where T : unmanaged, IEquatable<T>
		{
			// Same flow as the floating-point overload for any unmanaged T, but without the NoData
			// override, scaling, rounding or NoData replacement steps.
			if (!File.Exists(sourceFilename)) throw new System.IO.FileNotFoundException(sourceFilename);
			if (config == null) config = RasterFileConverterConfig.Default();

			pr ??= ProgressReporter.None();

			if (File.Exists(destinationFilename))
			{
				if (config.OverwriteDestinationFile)
				{
					pr.ReportMessage($"File {destinationFilename.InDoubleQuotes()} already exists, deleting...");
					File.Delete(destinationFilename);
				}
				else
				{
					throw new Exception($"File {destinationFilename.InDoubleQuotes()} already exists.");
				}
			}

			IDisposable cleanup = null;
			try
			{
				var raster = RasterReader.TryGetBestRasterizer<T>(sourceFilename, out var canFit, out cleanup, config.SuggestedDriver);
				var rasterDef = raster.RasterDefinition;


				IResample<T> resampler = raster;

				if (config.SourceClip != null) resampler = resampler.ClipTo(config.SourceClip.Value);

				Projection sourceProjection;
				if (config.OverrideSourceProjection != null)
				{
					sourceProjection = config.OverrideSourceProjection;
				}
				else
				{
					sourceProjection = GDALRaster.GetProjection(sourceFilename);
				}

				var destProjection = config.DestinationProjection ?? sourceProjection;

				// The destination projection is compared only when one was given; otherwise the
				// source projection is carried through unchanged.
				if (config.DestinationProjection != null)
				{
					if ((object)sourceProjection == destProjection || sourceProjection.IsEqual(destProjection))
					{
						pr.ReportMessage($"Projection matches destination (File will not reproject).");
					}
					else
					{
						pr.ReportMessage($"Projection does not match destination (File will be reprojected)");

						var transformer = new ReprojectionTransformer(sourceProjection, destProjection);
						resampler = resampler.WithTransformer(transformer);
						if (!rasterDef.TryTransform(transformer, out var trdef)) throw new Exception("Reprojection error.");
						rasterDef = trdef;
					}
				}
				else
				{
					destProjection = sourceProjection;
				}


				// Applied after reprojection, so it replaces any transformed grid.
				if (config.OverrideExportRaster != null) rasterDef = config.OverrideExportRaster;

				var sw = Stopwatch.StartNew();
				ExportWithOverviews(destinationFilename, resampler, rasterDef, destProjection, pr, canFit ? ParallelizationIntent.WeakParallelism : ParallelizationIntent.Single);
				sw.Stop();
				pr.ReportMessage($"Wrote {destinationFilename} in {sw.Elapsed}");

				return true;
			}
			catch (Exception e)
			{
				return OperationResult.Fail("Converting Raster file", e);
			}
			finally
			{
				cleanup?.Dispose();
			}

		}
	}
}
