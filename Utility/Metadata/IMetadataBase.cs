/*
 * Base contract for metadata entries, each identified by a string Key.
 */
namespace Utility.Metadata;
public interface IMetadataBase
{
	public string Key { get; }
}
