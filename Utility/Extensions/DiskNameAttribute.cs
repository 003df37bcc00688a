/*
 * Maps values, mostly enum members, to and from the short names held in a DiskNameAttribute.
 * Serialize reads the attribute from a value. Deserialize and TryDeserialize scan every member of
 * the enum for a matching name. GetDefaultEnumSerializers wraps that pair in untyped delegates and
 * reports the longest name.
 */
using System;
using Utility.Extensions.Attributes;

namespace Utility.Extensions
{
    public sealed class DiskNameAttribute : Attribute
    {
        public DiskNameAttribute( string diskName)
        {
            DiskName = diskName;
        }

        public string DiskName { get; private set; }

        public static string Serialize<T>( T obj, string fallbackName = "")
        {
            // A null object and an object with no attribute both give fallbackName.
            if( obj == null)
            {
                return fallbackName;
            }

            var attribute = obj.GetAttribute<DiskNameAttribute>();

            if( attribute == null)
            {
                return fallbackName;
            }

            return attribute.DiskName;
        }

        public static T Deserialize<T>(string s, T defaultReturn = default(T)) where T : struct, Enum
        {
            if( string.IsNullOrEmpty(s))
            {
                return defaultReturn;
            }

            // Linear scan with case-sensitive ordinal comparison; if two members share a name, the
            // first one enumerated wins, and an unmatched name gives defaultReturn.
            foreach( var value in EnumHelpers.Enumerate<T>())
            {
                var attribute = value.GetAttribute<DiskNameAttribute>();

                if( attribute != null && attribute.DiskName == s)
                {
                    return value;
                }
            }

            return defaultReturn;
        }

        public static bool TryDeserialize<T>(string s, out T retn) where T : struct, Enum
        {
            if (string.IsNullOrEmpty(s))
            {
                // Same matching as Deserialize, but a miss is reported through false, with retn
                // set to default.
                retn = default(T);
                return false;
            }

            foreach (var value in EnumHelpers.Enumerate<T>())
            {
                var attribute = value.GetAttribute<DiskNameAttribute>();

                if (attribute != null && attribute.DiskName == s)
                {
                    retn = value;
                    return true;
                }
            }

            retn = default;
            return false;
        }

        public static void GetDefaultEnumSerializers<T>(out Func<object, string> serializer, out Func<string, object> deserializer, out int maxStringLength, T fallbackValue) where T : struct, Enum
        {
            // fallbackValue must carry a DiskNameAttribute, because its DiskName is read without a
            // null check each time the serializer runs; that name is the output for a null or
            // unattributed object.
            serializer = ( obj) => DiskNameAttribute.Serialize(obj, fallbackValue.GetAttribute<DiskNameAttribute>().DiskName);
            deserializer = (str) => DiskNameAttribute.Deserialize(str, fallbackValue);

            // Longest DiskName among attributed members; for example, names "on" and "off" give 3.
            // Members without the attribute are skipped, so the result stays 0 if none have one.
            maxStringLength = 0;
            foreach( var value in EnumHelpers.Enumerate<T>())
            {
                var attribute = value.GetAttribute<DiskNameAttribute>();
                if( attribute != null)
                {
                    maxStringLength = Math.Max(attribute.DiskName.Length, maxStringLength);
                }
            }
        }
    }
}
