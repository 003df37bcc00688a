/*
 * Builds a directed graph in memory and writes it out as DGML XML. Nodes are keyed by Id, so a
 * second node with an existing Id is dropped and the first one stays. Links are kept in the order
 * they were added and are never merged. Grouping is done with links: AddToGroup stores the member
 * plus a Contains link from the group to it, and ToXml marks each container node so it is drawn as
 * an expandable box. ToXml turns both collections into one DirectedGraph element, and Serialize
 * saves that to a file.
 */
using System.Diagnostics;
using System.Xml.Linq;
using Utility.Processes;

namespace Utility.DGML;

/// <summary>
/// A node of a directed graph; nodes with the same Id are one node.
/// </summary>
public abstract class DGMLNode
{
	/// <summary>
	/// The key DGMLWriter stores the node under; objects with equal Id count as one node.
	/// </summary>
	public abstract string Id { get; }
	public virtual string Label { get; set; }
}

/// <summary>
/// A group node; the nodes added to it are drawn inside it.
/// </summary>
public class ContainerNode(string id, string label, bool expanded) : DGMLNode
{
	public override string Id { get; } = id;
	public bool Expanded { get; set; } = expanded;
	public override string Label { get; set; } = label;
}

/// <summary>
/// A directed edge between two node ids. A null Category writes no Category attribute, while the
/// writer uses Contains for group membership.
/// </summary>
public class Link(string source, string target, string category = null)
{
	public string Source { get; } = source;
	public string Target { get; } = target;
	public string Category { get; } = category;
}

public class ModuleNodeWrapper(ProcessModule module) : DGMLNode
{
	public ProcessModule Module { get; } = module;
	/// <summary>
	/// The module's file path is the id, so two modules loaded from the same file collapse to one
	/// node, while the label is the shorter module name.
	/// </summary>
	public override string Id => Module.FileName;
	public override string Label { get; set; } = module.ModuleName;
	/// <summary>
	/// False when the module has no file version information; VersionInfo likewise falls back to an
	/// empty string.
	/// </summary>
	public bool DebugMode => Module.FileVersionInfo?.IsDebug ?? false;
	public string VersionInfo => Module.FileVersionInfo?.FileVersion ?? "";
}

public class AssemblyNodeWrapper(AssemblyNode node) : DGMLNode
{
	public AssemblyNode Node { get; } = node;
	public override string Id => Node.ASMName;
	public override string Label { get; set; } = node.FriendlyName;
}

public class VCRuntimeNodeWrapper(VCRuntime runtime) : DGMLNode
{
	public VCRuntime Runtime { get; } = runtime;
	public override string Id => Runtime.RegistryValue;
	public override string Label { get; set; } = runtime.FriendlyName;
}

/// <summary>
/// Collects nodes, groups and links, and writes them as a DGML document.
/// </summary>
public class DGMLWriter
{
	public const string Namespace = "http://schemas.microsoft.com/vs/2009/dgml";
	private const string ContainsCategory = "Contains";

	private readonly Dictionary<string, DGMLNode> _nodes = [];
	private readonly List<Link> _links = [];
	/// <summary>
	/// Counts the groups made so far and only grows. Because it is incremented before use, the
	/// generated ids run Group1, Group2, and so on.
	/// </summary>
	private int _groupCount;

	public IReadOnlyCollection<DGMLNode> Nodes => _nodes.Values;
	public IReadOnlyList<Link> Links => _links;

	public void AddNode(DGMLNode node) => _nodes.TryAdd(node.Id, node);

	/// <summary>
	/// A new group node with its own id, whatever its label.
	/// </summary>
	public ContainerNode AddUniqueContainerNode(string label, bool expanded = true)
	{
		var node = new ContainerNode("Group" + (++_groupCount), label, expanded);
		AddNode(node);
		return node;
	}

	public void AddToGroup(ContainerNode group, DGMLNode node)
	{
		AddNode(node);
		// The link is added even when the node was already present, so adding one node to a group
		// twice writes two identical Contains links.
		_links.Add(new Link(group.Id, node.Id, ContainsCategory));
	}

	/// <summary>
	/// Puts the nodes into a new collapsed group labelled <paramref name="label"/>.
	/// </summary>
	public ContainerNode AddGroupedNodes(IEnumerable<DGMLNode> nodes, string label)
	{
		ContainerNode group = AddUniqueContainerNode(label, false);
		foreach (DGMLNode node in nodes)
			AddToGroup(group, node);
		return group;
	}

	public void AddLink(DGMLNode source, DGMLNode target) => _links.Add(new Link(source.Id, target.Id));

	public void AddLink(Link link) => _links.Add(link);

	public XDocument ToXml()
	{
		XNamespace ns = Namespace;
		var nodes = new XElement(ns + "Nodes", _nodes.Values.Select(n =>
		{
			// A node without a label shows its id instead.
			var x = new XElement(ns + "Node", new XAttribute("Id", n.Id), new XAttribute("Label", n.Label ?? n.Id));
			// Only container nodes get a Group attribute, Expanded or Collapsed according to their
			// flag.
			if (n is ContainerNode c)
				x.SetAttributeValue("Group", c.Expanded ? "Expanded" : "Collapsed");
			return x;
		}));
		var links = new XElement(ns + "Links", _links.Select(l =>
		{
			var x = new XElement(ns + "Link", new XAttribute("Source", l.Source), new XAttribute("Target", l.Target));
			if (l.Category != null)
				x.SetAttributeValue("Category", l.Category);
			return x;
		}));
		return new XDocument(new XElement(ns + "DirectedGraph", nodes, links));
	}

	public void Serialize(string filename) => ToXml().Save(filename);
}
