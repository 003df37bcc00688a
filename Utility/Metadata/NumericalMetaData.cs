/*
 * Holds a string key and a float value, both set once by the constructor and read-only afterwards.
 */
namespace Utility.Metadata
{
    public class NumericalMetaData : INumericalMetaData
    {
        public float Value { get; }

        public string Key { get; }

        public NumericalMetaData(string key, float value)
        {
            Key = key;
            Value = value;
        }
    }
}
