/*
 * Contract for map overlays driven by hit-test updates; ValidateNotDisposed is a default method,
 * so implementers call it through the interface type.
 */
namespace Geospatial.Rendering.Systems.Annotations;

public interface IMapAnnotation
{
    public bool IsDisposed { get; }

    void Update(HitTestArgs mousePt);
    void Dispose();

    /// <exception cref="InvalidOperationException">This instance is disposed.</exception>
    public void ValidateNotDisposed()
    {
        if (IsDisposed)
        {
            throw new InvalidOperationException("This annotation has already been disposed of.");
        }
    }
}
