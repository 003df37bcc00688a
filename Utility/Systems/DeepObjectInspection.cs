/*
 * Walks an object graph by reflection and reports each public property through a ProgressReporter,
 * wrapping every level in braces. PrintInternal, PrintProp and PrintIEnumerableProp recurse into
 * each other and share one HashSet. An object that is met a second time prints "(Already
 * displayed)" instead of being expanded again, which also stops cycles.
 */
using Utility.Progress;

namespace Utility.Systems;

public static class DeepObjectInspection
{
	const string SPACE = "  ";

	public static void Print(object obj, string title, ProgressReporter prog)
	{
		PrintInternal(obj, title, new HashSet<object>(), prog);
	}

	private static void PrintInternal(object obj, string title, HashSet<object> hs, ProgressReporter prog)
	{
		if (obj == null)
		{
			prog.ReportMessage(title + " (null)");
			return;
		}
		if (hs.Contains(obj))
		{
			prog.ReportMessage(title + $" (Already displayed)");
			return;
		}
		hs.Add(obj);
		var t = obj.GetType();
		prog.ReportMessage(title + $" ({t.Name})");
		prog.ReportMessage("{");

		var props = t.GetProperties();
		foreach (var prop in props)
		{
			// Indexers need arguments for GetValue, so they are skipped.
			if (prop.GetIndexParameters().Length > 0)
			{
				continue;
			}
			PrintProp(obj, prop, hs, TabOnce(prog));
		}

		prog.ReportMessage("}");
	}

	private static void PrintProp(object obj, System.Reflection.PropertyInfo prop, HashSet<object> hs, ProgressReporter prog)
	{
		// Primitives and strings print inline; string is tested here so it is never enumerated as
		// characters.
		if (prop.PropertyType.IsPrimitive || prop.PropertyType == typeof(string))
		{
			prog.ReportMessage(prop.Name + $" ({prop.PropertyType.Name}): " + prop.GetValue(obj)?.ToString());
			return;
		}
		prog.ReportMessage(prop.Name + $" ({prop.PropertyType})");
		prog.ReportMessage("{");

		if (prop.PropertyType.GetInterfaces().Contains(typeof(System.Collections.IEnumerable)))
		{
			PrintIEnumerableProp(obj, prop, hs, TabOnce(prog));
		}
		else
		{
			var val = prop.GetValue(obj);

			PrintInternal(val, prop.Name, hs, TabOnce(prog));
		}
		prog.ReportMessage("}");
	}

	private static void PrintIEnumerableProp(object obj, System.Reflection.PropertyInfo prop, HashSet<object> hs, ProgressReporter prog)
	{
		var val = (System.Collections.IEnumerable)prop.GetValue(obj);
		if (val == null)
		{
			return;
		}
		var ind = 0;
		foreach (var value in val)
		{
			PrintInternal(value, prop.Name + $"[{ind}]", hs, TabOnce(prog));
			ind++;
		}
	}

	/// <summary>
	/// Each nesting level wraps the reporter once more with the SPACE modifier.
	/// </summary>
	private static ProgressReporter TabOnce(ProgressReporter prog)
	{
		return prog.WithMessageModifier(SPACE, "");
	}
}
