/*
 * State of a resource; Default is the zero value fields start with.
 */
namespace Utility.Resources;
public enum ResourceState
{
	Default,
	Disabled,
	Enabled
}
