/*
 * Says whether an edit is being executed, undone or redone.
 */
namespace Geospatial.Rendering.Editing;
public enum EditExecutionMode
{
	Execute,
	Undo,
	Redo
}
