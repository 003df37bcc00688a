namespace Utility;

/// <summary>
/// Use this class to reference to disposable resources and achieve deterministic disposal where required.
/// </summary>
public class NativeResourceWrapper<T> : IDisposable where T : IDisposable
{
    /// <summary>
    /// Null in OpenOnDemand mode, where each call builds its own resource from _factory instead.
    /// </summary>
    private T? _resource;
    private Func<T>? _factory;
    private NativeResourceMode _resourceMode;

    private bool _isDisposed = false;

    /// <summary>
    /// Only KeepOpen makes Dispose release _resource. OnLoan and OpenOnDemand never dispose the
    /// held resource.
    /// </summary>
    public NativeResourceMode ResourceMode => _resourceMode;
    public bool OpensOnDemand => _resourceMode == NativeResourceMode.OpenOnDemand;
    public bool IsDisposed => _isDisposed;

    /// <summary>
    /// May be null
    /// </summary>
    public T? ResourceIfExists => _resource;

    /// <summary>
    /// The caller is borrowing a resource that will be disposed elsewhere.
    /// The caller must not dispose of the resource held by the wrapper - it's not theirs to dispose.
    /// </summary>
    /// <param name="resource"></param>
    /// <returns></returns>
    public static NativeResourceWrapper<T> Loan(T resource) => new(resource);

    /// <summary>
    /// The caller has received a loaned resource from another class - the original instance will not be disposed 
    /// because its wrapper has 'given' ownership to this new copy.
    /// </summary>
    /// <param name="resource"></param>
    /// <returns></returns>
    public static NativeResourceWrapper<T> Loan(NativeResourceWrapper<T> resource) => 
        new(resource._resource!, resource.ResourceMode == NativeResourceMode.KeepOpen ? NativeResourceMode.OnLoan : resource.ResourceMode)
            { _factory = resource._factory };

    /// <summary>
    /// The copy turns KeepOpen into OnLoan, so only this instance disposes the resource. An
    /// OpenOnDemand copy shares the factory and builds its own resources.
    /// </summary>
    public NativeResourceWrapper<T> CopyAsLoanedResource() => NativeResourceWrapper<T>.Loan(this);

    /// <summary>
    /// The caller is adopting a native wrapper and should assume ownership of disposal.
    /// The caller must dispose of the resource held by the wrapper - it's theirs to dispose.
    /// </summary>
    /// <param name="resource"></param>
    /// <returns></returns>
    public static NativeResourceWrapper<T> Give(T resource) => new(resource, NativeResourceMode.KeepOpen);

    private NativeResourceWrapper(T resource, NativeResourceMode resMode)
    {
        _resource = resource;
        _resourceMode = resMode;
    }

    /// <summary>
    /// Converting a bare T always yields an OnLoan wrapper, so a conversion never takes over
    /// ownership.
    /// </summary>
    public static implicit operator NativeResourceWrapper<T>(T resource) => NativeResourceWrapper<T>.Loan(resource);

    public NativeResourceWrapper(Func<T> factory)
    {
        _factory = factory;
        _resourceMode = NativeResourceMode.OpenOnDemand;
    }

    /// <summary>
    /// Use when some other object has full ownership, and will dispose itself.
    /// </summary>
    public NativeResourceWrapper(T resource)
    {
        _resource = resource;
        _resourceMode = NativeResourceMode.OnLoan;
    }

    /// <summary>
    /// In OpenOnDemand each call creates a new resource and disposes it when the call ends. The
    /// action must not keep a reference to it.
    /// </summary>
    public void UseResource(Action<T> readAction)
    {
        if (_resourceMode == NativeResourceMode.OpenOnDemand)
        {
            using var ownedResource = _factory!();
            readAction(ownedResource);
        }
        else
        {
            readAction(_resource!);
        }
    }

    public TOut UseResource<TOut>(Func<T, TOut> readAction)
    {
        TOut output;

        if (_resourceMode == NativeResourceMode.OpenOnDemand)
        {
            using var ownedResource = _factory!();
            output = readAction(ownedResource);
        }
        else
        {
            // Returns at once because output is only assigned on the on-demand path.
            return readAction(_resource!);
        }

        // The resource was already disposed when the using scope ended, so the result must not
        // depend on it.
        return output;
    }

    public async Task<TOut> UseResourceAsync<TOut>(Func<T, TOut> readAction)
    {
        if (_resourceMode == NativeResourceMode.OpenOnDemand)
        {
            // The factory runs on the pool thread, so the resource is created, used and disposed
            // there.
            var output = await Task.Run(() =>
            {
                using var ownedResource = _factory!();
                return readAction(ownedResource);
            });

            return output;
        }
        else
        {
            // The held resource is used from a pool thread, not from the caller's thread.
            var output = await Task.Run(() => readAction(_resource!));

            return output;
        }
    }

    // in case a resource is given for on-demand usage (in constructor), then you may later wish to hold open after the first dispose
    public void ChangeToKeepOpen(T newResource)
    {
        // A KeepOpen resource is disposed before it is replaced. An OnLoan resource stays with its
        // owner.
        if (_resourceMode == NativeResourceMode.KeepOpen)
        {
            // time to dispose the original? Previously we had a concrete resource
            _resource?.Dispose();
        }
        else if (_resourceMode == NativeResourceMode.OpenOnDemand)
        {
            _factory = null;
        }
        else if (_resourceMode == NativeResourceMode.OnLoan)
        {
            // forget it, just hold open now - the client is expected to do the honors and dispose appropriately
        }

        // After this the wrapper owns newResource and Dispose will release it, whatever the
        // previous mode was.
        _resourceMode = NativeResourceMode.KeepOpen;
        _resource = newResource;
    }

    // Similar situation to the previous method, but specifically managing programming inside DeferredBlock
    public void ChangeToOpenOnDemand(Func<T> newFactory)
    {
        // Disposing and clearing the held resource here means Dispose no longer touches it.
        if (_resourceMode == NativeResourceMode.KeepOpen)
        {
            // We are reversing out of KeepOpen mode, so we should dispose of the rsrc we have in hand
            _resource?.Dispose();
            _resource = default;
        }
        else if (_resourceMode == NativeResourceMode.OpenOnDemand)
        {
            _factory = null;
        }
        else if (_resourceMode == NativeResourceMode.OnLoan)
        {
            // we got a give from someone, so the factory call will be disposed by the client code
        }


        // From OnLoan, _resource stays set but is ignored, because OpenOnDemand calls only use the
        // factory.
        _resourceMode = NativeResourceMode.OpenOnDemand;
        _factory = newFactory;
    }

    /// <summary>
    /// The _isDisposed flag makes repeated calls do nothing. The resource is released only when
    /// disposing is true and the mode is KeepOpen.
    /// </summary>
    protected virtual void Dispose(bool disposing)
    {
        if (!_isDisposed)
        {
            if (disposing)
            {
                if (_resourceMode == NativeResourceMode.KeepOpen)
                {
                    _resource?.Dispose();
                }
            }

            _isDisposed = true;
        }
    }

    public void Dispose()
    {
        // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
        Dispose(disposing: true);
        GC.SuppressFinalize(this);
    }
}

/// <summary>
/// Same ownership rules as the single-type wrapper, but the factory takes an input on each call.
/// The fields are readonly, so the mode is fixed at construction.
/// </summary>
public class NativeResourceWrapper<TInput, T> : IDisposable where T : IDisposable
{
    private readonly T? _resource;
    private readonly Func<TInput, T>? _factory;
    private readonly NativeResourceMode _resourceMode;

    private bool _isDisposed;

    public NativeResourceMode ResourceMode => _resourceMode;
    public bool OpenOnDemand => _resourceMode == NativeResourceMode.OpenOnDemand;
    public bool IsDisposed => _isDisposed;

    /// <summary>
    /// May be null
    /// </summary>
    public T? ResourceIfExists => _resource;

    /// <summary>
    /// The caller is borrowing a resource that will be disposed elsewhere.
    /// The caller must not dispose of the resource held by the wrapper - it's not theirs to dispose.
    /// </summary>
    /// <param name="resource"></param>
    /// <returns></returns>
    public static NativeResourceWrapper<T> Loan(T resource) => new(resource);

    /// <summary>
    /// The caller is adopting a native wrapper and should assume ownership of disposal.
    /// The caller must dispose of the resource held by the wrapper - it's theirs to dispose.
    /// </summary>
    /// <param name="resource"></param>
    /// <returns></returns>
    public static NativeResourceWrapper<TInput, T> Give(T resource) => new(resource, NativeResourceMode.KeepOpen);

    private NativeResourceWrapper(T resource, NativeResourceMode resMode)
    {
        _resource = resource;
        _resourceMode = resMode;
    }

    public NativeResourceWrapper(Func<TInput, T> factory)
    {
        _factory = factory;
        _resourceMode = NativeResourceMode.OpenOnDemand;
    }

    /// <summary>
    /// Use when some other object has full ownership, and will dispose itself.
    /// </summary>
    public NativeResourceWrapper(T resource)
    {
        _resource = resource;
        _resourceMode = NativeResourceMode.OnLoan;
    }

    public void UseResource(TInput input, Action<T> readAction)
    {
        if (_resourceMode == NativeResourceMode.OpenOnDemand)
        {
            // The input goes only to the factory. Loaned or kept-open resources ignore it.
            using var ownedResource = _factory!(input);
            readAction(ownedResource);
        }
        else
        {
            readAction(_resource!);
        }
    }

    public TOut UseResource<TOut>(TInput input, Func<T, TOut> readAction)
    {
        TOut output;

        if (_resourceMode == NativeResourceMode.OpenOnDemand)
        {
            using var ownedResource = _factory!(input);
            output = readAction(ownedResource);
        }
        else
        {
            return readAction(_resource!);
        }

        return output;
    }
    protected virtual void Dispose(bool disposing)
    {
        if (!_isDisposed)
        {
            if (disposing)
            {
                if (_resourceMode == NativeResourceMode.KeepOpen)
                {
                    _resource?.Dispose();
                }
            }

            _isDisposed = true;
        }
    }

    public void Dispose()
    {
        // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
        Dispose(disposing: true);
        GC.SuppressFinalize(this);
    }
}
