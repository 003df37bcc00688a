/*
 * Bundles one editing input: command kind, hit-test location, modifier state and tool mode.
 * Omitted modifiers become an all-false EditModifiers, and the tool mode starts as Default.
 */
using Geospatial.Vectors;

namespace Geospatial.Rendering.Editing;

public struct EditCommand
{
	public ToolMode ToolMode;
	public CommandType Command;
	public HitTestArgs Location;
	public EditModifiers Modifiers;

	public EditCommand(CommandType cmd, HitTestArgs loc, EditModifiers? modifiers = null)
	{
		modifiers ??= new EditModifiers(false, false, false, false);

		Command = cmd;
		Location = loc;
		Modifiers = modifiers;
		ToolMode = ToolMode.Default;
	}
}
