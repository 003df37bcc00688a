/*
 * Contract for objects that write and read themselves in binary, with a file-loading factory.
 */
namespace Utility.Systems;

public interface IStreamableObject
{
	public void StreamIn(BinaryReader br);
	public void StreamOut(BinaryWriter bw);

	public static T StreamInFromFile<T>(string filename) where T : IStreamableObject, new()
	{
		var obj = new T();

		obj.StreamInFromFile(filename);

		return obj;
	}
}
