/*
 * Holds the assembly nodes from a load, can expand them into every dependency chain, and writes
 * them to a DGML graph. Microsoft assemblies go in their own container nested inside the main one.
 */
using System.Diagnostics;
using Utility.DGML;
using Utility.Extensions;

namespace Utility.Processes;


public class AssemblyMap
{
	public List<AssemblyNode> Nodes { get; }

	public AssemblyMap(IEnumerable<AssemblyNode> nodes)
	{
		Nodes = nodes.ToList();
	}

	/// <summary>
	/// A node reachable through several dependency chains appears once per chain, so the result may
	/// hold repeats.
	/// </summary>
	public List<AssemblyNode> Flatten()
	{
		List<AssemblyNode> ret = new List<AssemblyNode>();
		foreach (AssemblyNode node in Nodes)
		{
			ret.Add(node);
			ret.AddRange(node.FlattenDependencies());
		}

		return ret;
	}

	public void ExportDGML(DGMLWriter writer, bool groupSystemNodes = true)
	{
		ContainerNode nodeGroupContainer = writer.AddUniqueContainerNode(".Net Assembiles");
		ContainerNode msLibContainer = writer.AddUniqueContainerNode("Microsoft", false);
		writer.AddToGroup(nodeGroupContainer, msLibContainer);

		foreach (AssemblyNode node in Nodes)
		{
			AssemblyNodeWrapper asmNode = new AssemblyNodeWrapper(node);
			writer.AddNode(asmNode);
			if (IsMicrosoftLibrary(node))
			{
				writer.AddToGroup(msLibContainer, asmNode);
			}
			else
			{
				writer.AddToGroup(nodeGroupContainer, asmNode);
			}
			// Links from a non-Microsoft assembly to a Microsoft one point at the shared container
			// instead of the library, which keeps the graph small.
			foreach (AssemblyNode dep in node.Dependencies)
			{
				if (IsMicrosoftLibrary(dep) && !IsMicrosoftLibrary(node))
				{
					writer.AddLink(asmNode, msLibContainer);
				}
				else
				{
					writer.AddLink(new Link(node.ASMName, dep.ASMName));
				}
			}
		}
	}

	public static bool IsMicrosoftLibrary(AssemblyNode node)
	{
		return IsMicrosoftLibrary(node.VersionInfo);
	}

	/// <summary>
	/// Matches the company name case-insensitively; a null info or company gives false, so failed
	/// loads never count.
	/// </summary>
	public static bool IsMicrosoftLibrary(FileVersionInfo? info)
	{
		return info?.CompanyName?.ToLower().Contains("microsoft") ?? false;
	}
}
