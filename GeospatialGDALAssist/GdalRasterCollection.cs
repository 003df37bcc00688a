/*
 * Keeps open GDALRaster objects in one dictionary so callers share a single open raster per source
 * instead of reopening it. Keys are file names or connection strings, compared without regard to
 * case. Open and AddRange open a list of files up front. Acquire returns the cached raster, or
 * opens and caches it on first request. Lookups, inserts and removals all lock the dictionary
 * itself; Dispose iterates it without the lock and disposes every raster it holds.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.Extensions;
using Utility.Progress;

namespace Geospatial.GDALAssist
{
    /// <summary>
    /// A dictionary of GdalRasters where the index is the filename.
    /// </summary>
    public class GdalRasterCollection : IDisposable
    {
        /// <summary>
        /// Keys are file names or DatasetIdentifier connection strings; both kinds share this one
        /// map.
        /// </summary>
        public readonly Dictionary<string, GDALRaster> Rasters;

        public GdalRasterCollection()
        {
            // OrdinalIgnoreCase makes "A.tif" and "a.tif" the same key, so Acquire returns the
            // cached raster for either spelling.
            Rasters = new Dictionary<string, GDALRaster>(StringComparer.OrdinalIgnoreCase);
        }

        /// <summary>
        /// A null reporter is replaced with one that reports nothing. Files for which TryOpen
        /// returns null are left out and reported as warnings rather than stopping the build.
        /// </summary>
        public static GdalRasterCollection Open(IList<string> startingFiles, ProgressReporter prog = null )
        {
            if (prog is null)
            {
                prog = ProgressReporter.None();
            }

            var collection = new GdalRasterCollection();
            collection.AddRange(startingFiles, prog);
            return collection;
        }

        /// <summary>
        /// Either retrieve a GDALRaster object from the internal collection (if it exists already), or open the raster to get that object, then add it to the collection and return it.
        /// </summary>
        /// <param name="filename"></param>
        /// <returns></returns>
        public GDALRaster Acquire(string filename)
        {
            // The lock spans lookup, open and insert, so two threads asking for the same missing
            // file get one raster rather than each opening its own. Other callers wait while a
            // slow open runs.
            lock (Rasters)
            {
                if (Rasters.TryGetValue(filename, out GDALRaster raster))
                {
                    return raster;
                }
                else
                {
                    // A failed open is not cached, so a later call for the same name tries to open
                    // the file again.
                    raster = GDALRaster.TryOpen(filename);
                    if (raster is null)
                    {
                        return null;
                    }
                    else
                    {
                        Rasters[filename] = raster;
                        return raster;
                    }
                }
            }
        }
        /// <summary>
        /// Same caching rule as the file-name overload, keyed on the identifier's ConnectionString.
        /// </summary>
        public GDALRaster Acquire(DatasetIdentifier id)
        {
            lock (Rasters)
            {
                if (Rasters.TryGetValue(id.ConnectionString, out GDALRaster raster))
                {
                    return raster;
                }
                else
                {
                    raster = GDALRaster.TryOpen(id);
                    if (raster is null)
                    {
                        return null;
                    }
                    else
                    {
                        Rasters[id.ConnectionString] = raster;
                        return raster;
                    }
                }
            }
        }

        /// <summary>
        /// Each file is opened outside the lock, so opening does not block Acquire. The lock is
        /// taken only to store the result and report.
        /// </summary>
        public void AddRange(IList<string> filenames, ProgressReporter prog = null)
        {
            if (prog is null)
            {
                prog = ProgressReporter.None();
            }

            int total = filenames.Count();
            int prog_count = 0;
            foreach (var filename in filenames)
            {
                var raster = GDALRaster.TryOpen(filename);
                lock (Rasters)
                {
                    if (raster != null)
                    {
                        // Assigning through the indexer replaces any entry already stored under
                        // that name.
                        Rasters[filename] = raster;
                    }
                    else
                    {
                        prog.ReportWarning(filename.InDoubleQuotes() + " could not be opened.");
                    }
                    prog_count++;
                    // Progress is the whole percentage of files processed: with 4 files the
                    // reports are 25, 50, 75 and 100. An empty list never enters the loop, so the
                    // division by a zero total is never reached.
                    prog.ReportProgress((int)(100.0f * prog_count / total));
                }
            }
        }
        /// <summary>
        /// Opens with the named GDAL driver through the GDALRaster constructor, so there is no null
        /// check or warning. An exception from the constructor stops the loop and leaves the
        /// earlier files already added.
        /// </summary>
        public void AddRange(IList<string> filenames, string driverShortName)
        {
            foreach (var filename in filenames)
            {
                var raster = new GDALRaster(filename, driverShortName);
                lock (Rasters)
                {
                    Rasters[filename] = raster;
                }
            }
        }

        public void Remove(string filename)
        {
            // Disposes before removing so the raster's native handle is released while it is still
            // reachable; this path runs under the same lock as the writers.
            lock (Rasters)
            {
                if (Rasters.TryGetValue(filename, out GDALRaster raster))
                {
                    raster.Dispose();
                    Rasters.Remove(filename);
                }
            }
        }
        /// <summary>
        /// Each name takes the lock separately, so other threads can run between removals. Names
        /// not present are skipped.
        /// </summary>
        public void RemoveRange(IEnumerable<string> filenames)
        {
            foreach (var filename in filenames)
            {
                Remove(filename);
            }
        }

        #region IDisposable Support
        private bool _disposedValue = false; // Pour détecter les appels redondants
        /// <summary>
        /// Only the disposing path releases the rasters. The entries themselves are left in
        /// Rasters.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!_disposedValue)
            {
                if (disposing)
                {
                    foreach (var kvp in Rasters)
                    {
                        kvp.Value?.Dispose();
                    }
                }

                _disposedValue = true;
            }
        }

        // Ce code est ajouté pour implémenter correctement le modèle supprimable.
        public void Dispose()
        {
            // Passing true disposes the held rasters; the flag makes later calls do nothing.
            Dispose(true);
            GC.SuppressFinalize(this);
        } 
        #endregion
    }
}
