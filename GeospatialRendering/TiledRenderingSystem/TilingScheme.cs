/*
 * Tile numbering choice: TMS counts rows from the bottom, XYZ from the top.
 */
namespace Geospatial.Rendering.TiledRenderingSystem;
public enum TilingScheme {
    TMS,
    XYZ
}
