/*
 * Metadata entry whose value is a float alongside its inherited Key.
 */
namespace Utility.Metadata;
public interface INumericalMetaData: IMetadataBase
{
	float Value { get; }
}
