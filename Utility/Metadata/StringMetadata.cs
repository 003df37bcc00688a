/*
 * Holds a string key and a string value, both set once by the constructor and read-only
 * afterwards.
 */
namespace Utility.Metadata
{
    public class StringMetadata : IStringMetaData
    {
        public string Value { get; }

        public string Key { get; }

        public StringMetadata(string key, string value)
        {
            Key = key;
            Value = value;
        }
    }
}
