/*
 * Lists edit commands: open and close, interaction stages, delete, and None.
 */
using Geospatial.Vectors;

namespace Geospatial.Rendering.Editing;
public enum CommandType
{
	Open,
	Close,
	OpenOrClose,
	Interact,
	BeginInteraction,
	ContinueInteraction,
	CancelInteraction,
	FinishInteraction,
	Delete,
	None,
}
