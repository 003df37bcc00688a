/*
 * Queries the assemblies loaded in the current application domain, finds public non-interface
 * types assignable to a given type, and reads field or property values by following member names.
 * The listing and search methods share the assembly filtering. The path methods resolve one member
 * per step and feed each value into the next lookup.
 */
using System.Collections.Concurrent;
using System.Reflection;

namespace Utility.Reflection;

public static class ReflectionHelpers
{
	public static Assembly[] GetLoadedAssemblies(AssemblyExcludeCriteria exclude = AssemblyExcludeCriteria.None)
	{
		// No exclusion?  Return the whole shebang
		if (exclude == AssemblyExcludeCriteria.None)
		{
			return CurrentAssemblies();
		}

		// Any criteria other than None drops assemblies whose full name starts with System.,
		// Microsoft. or netstandard.
		return CurrentAssemblies().WhereNotMsft().ToArray();
	}

	public static Assembly[] GetLoadedAssembliesThatReference(Assembly asm, AssemblyExcludeCriteria exclude = AssemblyExcludeCriteria.None)
	{
		if (exclude == AssemblyExcludeCriteria.None)
		{
			return CurrentAssemblies().Where(a => References(a, asm)).ToArray();
		}
		else
		{
			return CurrentAssemblies().WhereNotMsft().Where(a => References(a, asm)).ToArray();
		}
	}

	#region Resolve Assemblies
	private static Assembly[] CurrentAssemblies() => AppDomain.CurrentDomain.GetAssemblies();

	private static bool References(Assembly src, Assembly target)
	{
		// Matches by exact full name, so a reference to a different version or public key token
		// does not count.
		return src.GetReferencedAssemblies().Any(asm => asm.FullName.Equals(target.FullName));
	}

	private static IEnumerable<Assembly> WhereNotMsft(this IEnumerable<Assembly> assemblies)
	{
		return assemblies.Where(asm => !asm.FullName.StartsWith("System.") && !asm.FullName.StartsWith("Microsoft.") && !asm.FullName.StartsWith("netstandard"));
	}
	#endregion

	#region Assembly Querying

	/// <summary>
	/// Unlike the generic overloads, this accepts any type, including classes, without the
	/// interface check.
	/// </summary>
	public static List<Type> FindAllImplementationsOf(Type tType, AssemblyExcludeCriteria exclude = AssemblyExcludeCriteria.None)
	{
		Assembly origAsm = Assembly.GetAssembly(tType);
		Assembly[] asms = GetLoadedAssembliesThatReference(origAsm, exclude);

		List<Type> types = [];

		// An assembly does not normally list itself as a reference, so the defining assembly is
		// searched explicitly unless it already appears.
		if (!asms.Contains(origAsm))
		{
			types.AddRange(FindImplInternal(origAsm, tType));
		}

		foreach (Assembly asm in asms)
		{
			types.AddRange(FindImplInternal(asm, tType));
		}
		return types;
	}

	public static List<Type> FindAllImplementationsOf<T>(AssemblyExcludeCriteria exclude = AssemblyExcludeCriteria.None)
	{
		AssertIsInterface<T>(out Type tType);

		Assembly origAsm = Assembly.GetAssembly(tType);
		Assembly[] asms = GetLoadedAssembliesThatReference(origAsm, exclude);

		List<Type> types = [];

		if (!asms.Contains(origAsm))
		{
			types.AddRange(FindImplInternal(origAsm, tType));
		}

		foreach (Assembly asm in asms)
		{
			types.AddRange(FindImplInternal(asm, tType));
		}
		return types;
	}

	public static List<Type> FindAllImplementationsOf<T>(Assembly asm)
	{
		AssertIsInterface<T>(out Type tType);

		return	FindImplInternal(asm, tType).ToList();
	}

	public static List<Type> FindAllImplementationsOf<T>(IEnumerable<Assembly> asms)
	{
		AssertIsInterface<T>(out Type tType);

		List<Type> types = [];
		foreach (Assembly asm in asms)
		{
			types.AddRange(FindImplInternal(asm, tType));
		}

		return types;
	}

	private static void AssertIsInterface<T>(out Type tType)
	{
		tType = typeof(T);
		if (!tType.IsInterface)
		{
			throw new Exception("Given Type " + tType.FullName + " must be an interface.");
		}
	}

	private static IEnumerable<Type> FindImplInternal(Assembly asm, Type tType)
	{
		// Keeps only public exported types that are not interfaces. Abstract classes count, and
		// for a class argument the class itself matches.
		return asm.ExportedTypes.Where(t => !t.IsInterface && t.IsAssignableTo(tType));
	}

	#endregion

	#region Evaluation

	/// <summary>
	/// For path ["A", "B"] returns obj.A.B; an empty path returns obj unchanged.
	/// </summary>
	public static object EvaluatePath(this object obj, string[] path)
	{
		MemberInfo? mem = null;
		object resultObj = obj;
		foreach (string pathPart in path)
		{
			mem = EvaluatePathInfo(resultObj, pathPart);
			resultObj = GetValue(mem, resultObj);
		}

		return resultObj;
	}

	/// <summary>
	/// Returns the member found at the last step, still reading each value so the next step can
	/// look up its member; an empty path yields null.
	/// </summary>
	public static MemberInfo EvaluatePathInfo(this object obj, string[] path)
	{
		MemberInfo? mem = null;
		object resultObj = obj;
		foreach (string pathPart in path)
		{
			mem = EvaluatePathInfo(resultObj, pathPart);
			resultObj = GetValue(mem, resultObj);
		}

		return mem;
	}

	public static MemberInfo EvaluatePathInfo(object obj, string pathPart)
	{
		Type objType = obj.GetType();
		// GetMember without binding flags sees only public members; when several share the name,
		// the first one returned is taken.
		MemberInfo[] members = objType.GetMember(pathPart);
		if (members.Length == 0)
		{
			throw new InvalidOperationException(pathPart + " is not a valid field/property on " + obj.GetType().ToString());
		}
		return members[0];
	}

	public static object? EvaluatePath(object obj, string pathPart)
	{
		MemberInfo objMember = EvaluatePathInfo(obj, pathPart);
		return GetValue(objMember, obj);
	}

	public static object? GetValue(this MemberInfo mem, object obj)
	{
		switch (mem.MemberType)
		{
			case MemberTypes.Field:
				return (mem as FieldInfo).GetValue(obj);
			case MemberTypes.Property:
				return (mem as PropertyInfo).GetValue(obj);
			// Methods, events and other member kinds cannot be read and throw here.
			default:
				throw new InvalidOperationException(mem.Name + " is not a valid field/property on " + obj.GetType().ToString());
		}
	}

	#endregion	
}
