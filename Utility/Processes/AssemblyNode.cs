/*
 * Wraps one assembly load attempt, keeping either the loaded assembly or the caught exception,
 * plus child nodes for its references, and flattens that tree depth first.
 */
using System.Diagnostics;
using System.Reflection;
using Utility.Extensions;

namespace Utility.Processes;

[DebuggerDisplay("{ASMName}")]
public class AssemblyNode
{
	public Assembly? Assembly { get; }
	public Exception? Error { get; }

	public List<AssemblyNode> Dependencies { get; }

	public string ASMName { get; }

	public string FriendlyName
	{
		get
		{
			string ret = Path.GetFileNameWithoutExtension(ASMName);
			if (Assembly == null)
			{
				ret += " (Failed)";
			}

			return ret;
		}
	}

	/// <summary>
	/// Reads file version data from disk on every access; null when the load failed.
	/// </summary>
	public FileVersionInfo? VersionInfo { get => Assembly == null ? null : FileVersionInfo.GetVersionInfo(Assembly.Location); }

	public AssemblyNode(string name, Assembly? asm, Exception? err = null)
	{
		ASMName = name;
		Assembly = asm;
		Error = err;
		Dependencies = new List<AssemblyNode>();
	}

	public List<AssemblyNode> FlattenDependencies()
	{
		List<AssemblyNode> ret = new List<AssemblyNode>();

		if (Dependencies.IsNullOrEmpty())
		{
			return ret;
		}

		foreach (AssemblyNode node in Dependencies)
		{
			ret.Add(node);
			ret.AddRange(node.FlattenDependencies());
		}

		return ret;
	}

	public static AssemblyNode Load(string asmStr)
	{
		try
		{
			return new AssemblyNode(asmStr, Assembly.LoadFrom(asmStr), null);
		}
		catch (Exception ex)
		{
			return new AssemblyNode(asmStr, null, ex);
		}
	}

	/// <summary>
	/// If loading by identity fails for any reason, retries as a file named after the simple name
	/// with .dll appended, e.g. Foo becomes Foo.dll. The node's name is then that file name, not
	/// the full name.
	/// </summary>
	public static AssemblyNode Load(AssemblyName asmName)
	{
		try
		{
			return new AssemblyNode(asmName.FullName, Assembly.Load(asmName), null);
		}
		catch
		{
			string asmStr = asmName.Name;
			if (!asmStr.EndsWith(".dll"))
			{
				asmStr += ".dll";
			}
			return Load(asmStr);
		}
	}
}
