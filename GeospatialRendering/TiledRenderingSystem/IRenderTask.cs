/*
 * A render unit whose Render returns a bool, with a separately settable RenderSuccess flag.
 */
namespace Geospatial.Rendering.TiledRenderingSystem;
public interface IRenderTask {
    bool RenderSuccess { 
        get; 
        set;
    }
    bool Render();
}
