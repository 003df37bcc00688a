using System.Collections.Generic;

namespace Utility.Extensions;

/// <summary>
/// The list helpers that the mesh-topology code calls (through <c>using Utility.Extensions</c>):
/// enumeration with indices, reversed copies and appends, and rotation in place.
/// </summary>
internal static class MeshListExtensions
{
	/// <summary>Each item with its position.</summary>
	public static IEnumerable<(T item, int index)> WithIndex<T>(this IEnumerable<T> source)
	{
		int i = 0;
		foreach (var item in source)
			yield return (item, i++);
	}

	/// <summary>Each point of a point collection with its position.</summary>
	public static IEnumerable<(Geospatial.Vectors.Point item, int index)> WithIndex(this Geospatial.Vectors.PointCollection source) =>
		((IEnumerable<Geospatial.Vectors.Point>)source).WithIndex();

	/// <summary>Appends the items in reverse order.</summary>
	public static void AddRangeReverse<T>(this List<T> list, IEnumerable<T> items)
	{
		var reversed = new List<T>(items);
		reversed.Reverse();
		list.AddRange(reversed);
	}

	/// <summary>A reversed copy; the list itself is unchanged.</summary>
	public static List<T> CloneReversed<T>(this List<T> list)
	{
		var copy = new List<T>(list);
		copy.Reverse();
		return copy;
	}

	/// <summary>Rotates in place so the item at shift comes first ([a,b,c,d] by 1 gives [b,c,d,a]).</summary>
	public static void RotateForward<T>(this List<T> list, int shift)
	{
		if (list.Count == 0) return;
		shift = ((shift % list.Count) + list.Count) % list.Count;
		var head = list.GetRange(0, shift);
		list.RemoveRange(0, shift);
		list.AddRange(head);
	}

	/// <summary>Rotates in place the other way ([a,b,c,d] by 1 gives [d,a,b,c]).</summary>
	public static void RotateBackward<T>(this List<T> list, int shift) => list.RotateForward(-shift);
}
