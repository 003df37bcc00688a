/*
 * Actions on a resource: default, add, delete or save.
 */
namespace Utility.Resources;
public enum ResourceModifier
{
	Default,
	Add,
	Delete,
	Save
}
