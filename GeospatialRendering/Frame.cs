/*
 * Wraps one render layer with the color buffer it draws into. It remembers the layer render state
 * it last drew, so callers can tell whether the buffer is stale. Dispose releases the buffer.
 */
using System.Diagnostics;
using Geospatial.Rendering.Helpers;
using Geospatial.Rendering.Layers;
using Microsoft.Extensions.Logging;
using Utility.Formatting;
using Utility.Logging;

namespace Geospatial.Rendering;

[DebuggerDisplay("{Layer.Name}")]
public class Frame : ColorBufferProviderBase, IDisposable
{
    private bool _isDisposed;
    private int _colorBufferSize;

    public IRenderLayer Layer { get; set; }
    public long LastRenderState { get; set; }
    protected override int ColorBufferSize => _colorBufferSize;

    public Frame(IRenderLayer layer, int frameSize)
    {
        Layer = layer;
        // -1 marks the frame as never drawn, so IsValid stays false until a render records the
        // layer's state, unless the layer itself reports -1.
        LastRenderState = -1;
        _colorBufferSize = frameSize;
    }

    ~Frame()
    {
        try
        {
            // The exception is caught at once, so an undisposed frame never makes finalization
            // fail.
            if (!_isDisposed)
                throw new Exception("Memory leak: not disposing a frame.");
        }
        catch
        {
        }
    }

    public bool IsValid() => Layer.GetRenderState() == LastRenderState;

    protected virtual void Dispose(bool disposing)
    {
        if (!_isDisposed)
        {
            if (disposing)
            {
                DisposeColorBuffer();
            }
            _isDisposed = true;
        }
    }
    public void Dispose()
    {
        Dispose(disposing: true);
        GC.SuppressFinalize(this);
    }
}
