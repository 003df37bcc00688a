/*
 * Carries state for resample calls: an opaque SpatialCache object and disposables registered to be
 * released together with it.
 */
using System;
using System.Collections.Generic;

namespace Geospatial.Rasters
{
    public class ResampleCache : IDisposable
    {
        public object? SpatialCache;

        private List<IDisposable>? _disposables;

        public void TrackDisposable(IDisposable disposable)
        {
            // The list is created on first registration, so a cache that never tracks anything
            // allocates none.
            _disposables ??= new List<IDisposable>();
            _disposables.Add(disposable);
        }

        #region Internals
        private bool _isDisposed;

        public void Dispose()
        {
            // Disposing twice is harmless because later calls return at once. Tracked items are
            // disposed in registration order, and then the references are dropped.
            if (_isDisposed)
            {
                return;
            }

            _isDisposed = true;

            if (_disposables != null)
            {
                foreach (var disposable in _disposables)
                {
                    disposable.Dispose();
                }
            }
            SpatialCache = null;
            _disposables = null;
        }

        ~ResampleCache()
        {
            if (!_isDisposed)
            {
                var x = _disposables;
            }
        }
        #endregion  
    }
}
