/*
 * Contract for objects that list metadata entries and raise update events.
 */
namespace Utility.Metadata;
public interface IHasMetadata
{
	public delegate void MetadataUpdatedEvent(IHasMetadata sender);
	public event MetadataUpdatedEvent MetadataUpdated;
	public List<IMetadataBase> GetMetadata();
}
