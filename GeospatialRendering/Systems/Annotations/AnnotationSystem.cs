/*
 * Keeps map annotations, pushes hit-test updates to each one, and disposes them all on shutdown.
 * Invalidate stores the newest non-null hit-test args and, unless an update pass is already
 * running, runs one pass over every annotation with those args. A failing annotation is logged and
 * skipped.
 */
using Microsoft.Extensions.Logging;


using Utility;
using Utility.DataStructures;
using Utility.Logging;
using Utility.DataStructures;

namespace Geospatial.Rendering.Systems.Annotations;

public class AnnotationSystem : IDisposable
{
    private static readonly ILogger _logger = LogHelper.GetLogger("AnnotationSystem");

    private bool _isDisposed;
    /// <summary>
    /// Args for the next pass. They are reset to null after each pass, so a later argument-less
    /// Invalidate passes null.
    /// </summary>
    private HitTestArgs _latestAnnotationHitTestArgs;
    /// <summary>
    /// True during a pass. An Invalidate arriving then, for example from an annotation's Update,
    /// only records its args and returns.
    /// </summary>
    private bool _waitingForAnnotationInvalidation;

    private AdvancedCollection<IMapAnnotation> Annotations { get; }

    public ISynchronizationContext SynchronizationContext { get; }

    public AnnotationSystem(ISynchronizationContext syncContext)
    {
        SynchronizationContext = syncContext;
        Annotations = new AdvancedCollection<IMapAnnotation>();
    }

    ~AnnotationSystem()
    {
        Dispose(false);
    }


    public void Invalidate()
    {
        Invalidate(null);
    }

    public void Invalidate(HitTestArgs args)
    {
        if (args != null)
        {
            _latestAnnotationHitTestArgs = args;
        }

        if (_waitingForAnnotationInvalidation)
        {
            return;
        }

        _waitingForAnnotationInvalidation = true;
        UpdateAnnotations(_latestAnnotationHitTestArgs);
        _latestAnnotationHitTestArgs = null;
        _waitingForAnnotationInvalidation = false;
    }

    private void UpdateAnnotations(HitTestArgs args)
    {
        foreach (var annotation in Annotations)
        {
            // Catching per annotation keeps one failing Update from stopping the rest.
            try
            {
                annotation.Update(args);
            }
            catch (Exception e)
            {
                _logger.LogError(e, "Annotation error.");
            }
        }
    }

    public void AddAnnotation(IMapAnnotation annotation)
    {
        Annotations.Add(annotation);
    }

    public void Dispose()
    {
        Dispose(true);

        GC.SuppressFinalize(this);
    }

    public void Dispose(bool isDisposing)
    {
        // False means the call came from the finalizer.
        if (!isDisposing)
        {
            _logger.LogWarning("Failed to dispose AnnotationSystem when finished.");
        }

        if (_isDisposed)
        {
            throw new ObjectDisposedException(nameof(AnnotationSystem));
        }


        if (!_isDisposed)
        {
            foreach (var annotation in Annotations)
            {
                annotation.Dispose();
            }

            _isDisposed = true;
        }
    }
}
