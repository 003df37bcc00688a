/*
 * Streams lists of IStreamableObject as a count followed by each element, and streams one object
 * to or from a file.
 */
using System.IO;

namespace Utility.Systems;

public static class StreamableObjectExtensions
{
	public static void StreamCollectionOut<T>(this BinaryWriter bw, IList<T> elements) where T : IStreamableObject
	{
		if (elements == null)
		{
			bw.Write(0);
			return;
		}
		bw.Write(elements.Count);
		for (int ii = 0; ii < elements.Count; ii++)
		{
			elements[ii].StreamOut(bw);
		}
	}

	/// <summary>
	/// A zero count yields null rather than an empty array, matching what StreamCollectionOut
	/// writes for a null list. Each element is built through its parameterless constructor.
	/// </summary>
	public static T[] StreamCollectionIn<T>(this BinaryReader br) where T : IStreamableObject
	{
		var count = br.ReadInt32();
		if (count == 0)
		{
			return null;
		}
		var res = new T[count];
		for (int ii = 0; ii < count; ii++)
		{
			var t = Activator.CreateInstance<T>();
			t.StreamIn(br);
			res[ii] = t;
		}
		return res;
	}

	public static void StreamOutToFile(this IStreamableObject obj, string filename)
	{
		// The existing file is removed first; FileMode.Create below then makes a fresh one.
		if (File.Exists(filename))
		{
			File.Delete(filename);
		}
		using var fs = new FileStream(filename, FileMode.Create, FileAccess.Write);
		using var bw = new BinaryWriter(fs);
		obj.StreamOut(bw);
	}

	public static void StreamInFromFile(this IStreamableObject obj, string filename)
	{
		if (!File.Exists(filename))
		{
			throw new FileNotFoundException(filename);
		}
		using var fs = new FileStream(filename, FileMode.Open, FileAccess.Read);
		using var br = new BinaryReader(fs);
		obj.StreamIn(br);
	}
}
