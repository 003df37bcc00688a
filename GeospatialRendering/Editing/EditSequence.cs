/*
 * Empty class: it declares no members and holds no state.
 */
namespace Geospatial.Rendering.Editing;

public class EditSequence
{
}
