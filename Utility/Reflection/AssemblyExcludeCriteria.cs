/*
 * Choices for excluding assemblies: none, or all System and Microsoft ones.
 */
namespace Utility.Reflection
{
	public enum AssemblyExcludeCriteria
	{
		None,
		AllSystemAndMicrosoft
	};
}
