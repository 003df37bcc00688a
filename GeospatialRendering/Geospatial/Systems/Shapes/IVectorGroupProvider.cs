/*
 * Provider contract: Acquire yields an IVectorCanvas, and Return accepts any IShape.
 */
namespace Geospatial.Systems.Shapes;
public interface IVectorGroupProvider {
    IVectorCanvas Acquire();
    void Return(IShape shape);
}
