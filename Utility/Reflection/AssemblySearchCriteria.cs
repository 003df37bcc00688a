/*
 * Choices for which assemblies to search: executing, all loaded, or referencing ones.
 */
namespace Utility.Reflection
{
	public enum AssemblySearchCriteria
	{
		CurrentExecutingAssembly,
		AllLoadedAssemblies,
		AllLoadedAssembliesThatReferenceThisOne
	};
}
