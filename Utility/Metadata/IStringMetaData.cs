/*
 * Metadata entry whose value is a string alongside its inherited Key.
 */
namespace Utility.Metadata;
public interface IStringMetaData : IMetadataBase
{
	string Value { get; }
}
