using System.Reflection;

namespace Utility.Processes;

/// <summary>
/// Ideally would be replicable without requiring dotnet to load the assemblies.  The fact that _we're_ loading these for inspecting is the part that scares me
/// </summary>
public class AssemblyLoader
{
	public static AssemblyMap TryLoadAssemblyRecursive(string asm)
	{
		// Returns a map holding only the failed node if the root cannot be loaded.
		AssemblyNode ret = AssemblyNode.Load(asm);
		if (ret.Assembly == null)
		{
			return new AssemblyMap([ret]);
		}

		Dictionary<string, AssemblyNode> uniqueAssemblies = new Dictionary<string, AssemblyNode>();
		uniqueAssemblies.Add(ret.Assembly.FullName, ret);

		// Keys are full names, so each assembly is recursed into only once; this stops reference
		// cycles from recursing forever.
		RecurseAssemblyInternal(ret, uniqueAssemblies);

		return new AssemblyMap(uniqueAssemblies.Select(kvp => kvp.Value));
	}

	private static void RecurseAssemblyInternal(AssemblyNode parentNode, Dictionary<string, AssemblyNode> uniqueAssemblies)
	{
		if (parentNode.Assembly == null)
		{
			return;
		}

		foreach (AssemblyName asmRef in parentNode.Assembly.GetReferencedAssemblies())
		{
			AssemblyNode newNode = AssemblyNode.Load(asmRef);
			// Every reference gets a new node, even if it was already seen, so Dependencies can
			// hold duplicates and failed loads that are missing from the unique set.
			parentNode.Dependencies.Add(newNode);			

			if (newNode.Assembly != null && !uniqueAssemblies.ContainsKey(newNode.Assembly.FullName))
			{
				uniqueAssemblies.Add(newNode.Assembly.FullName, newNode);
				RecurseAssemblyInternal(newNode, uniqueAssemblies);
			}
		}
	}
}
