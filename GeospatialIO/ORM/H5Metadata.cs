/*
 * Maps an object's properties to HDF5 attributes on one group, and back, by reflection. Write and
 * Read walk every instance property. A property marked MetadataAttribute becomes one attribute
 * named prefix plus key. Its type decides how it is stored: string, enum alias text, supported
 * primitive or DateTime, with any other type handed to a serializer registered in H5Serializers. A
 * property marked ComplexColumnAttribute is recursed into with its column prefix added, so nested
 * values land in the same group under longer names. Bad data is logged and skipped, while
 * unsupported declarations throw.
 */
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Numerics;
using System.Reflection;
using System.Text;
using Utility.Logging;
using Utility.Attributes;
using H5Assist;
using H5Assist.Identifiers;
using Utility;
using Utility.ORM;

namespace Geospatial.IO.ORM
{
    public static class H5Metadata
    {
        private static readonly ILogger _logger = LogHelper.GetLogger(nameof(H5Metadata));

        /// <summary>
        /// Writes every metadata property of instance to attributes on rootH5Group, each named
        /// prefix plus key.
        /// </summary>
        public static void Write<T>(T instance, H5Writer hw, string rootH5Group, string prefix = "")
        {
            if (instance == null)
                throw new ArgumentNullException(nameof(instance));

            if (hw == null) 
                throw new ArgumentNullException(nameof(hw));

            if (string.IsNullOrEmpty(rootH5Group))
                throw new ArgumentNullException(nameof(rootH5Group));

            if(!rootH5Group.EndsWith("/"))
                rootH5Group += "/"; 

            // The group is created at the first metadata property, so an instance with none
            // creates no group here.
            bool groupMade = false;

            Type instanceType = instance.GetType();
            PropertyInfo[] properties = GetAllProperties(instanceType);
            foreach (var property in properties)
            {
                foreach (var attribute in property.GetCustomAttributes())
                {
                    if(attribute is MetadataAttribute md)
                    {
                        // A non-empty PathRelativeTarget throws, even after earlier properties
                        // were already written.
                        if (!string.IsNullOrEmpty(md.PathRelativeTarget))
                            throw new NotSupportedException("PathRelativeTarget is not supported.");

                        if(!groupMade)
                        {
                            if (!hw.ExistsAsGroup(rootH5Group))
                                hw.CreateGroup(rootH5Group);

                            groupMade = true;
                        }

                        // The declared property type chooses the branch, not the runtime type of
                        // the value.
                        Type valueType = property.PropertyType;

                        object value = property.GetValue(instance);
                        string name = prefix + md.KeyName;

                        // A null value skips the property and leaves any attribute already stored
                        // under that name unchanged. The debug log is written only for
                        // non-optional properties.
                        if (value == null)
                        {
                            if (!md.Optional)
                                _logger.LogDebug("Cannot write null property {typeName}.{propName}", instanceType.FullName, property.Name);

                            continue;
                        }

                        if (valueType == typeof(string) || valueType == typeof(StringBuilder))
                        {
                            string str;
                            if (valueType == typeof(StringBuilder))
                                str = (value as StringBuilder)?.ToString() ?? "";
                            else
                                str = value as string;

                            // An empty or null string is not stored. Any attribute already there
                            // is deleted, so Read later treats the key as missing.
                            if (!string.IsNullOrEmpty(str))
                                hw.WriteAttribute(rootH5Group, name, str);
                            else if (hw.ExistsAsAttribute(rootH5Group, name))
                                hw.DeleteAttribute(rootH5Group, name);
                        }
                        else if (valueType.IsEnum)
                        {
                            // Enum values are written as their alias text from AliasAttribute's
                            // map. A value missing from the map is logged and not written.
                            var dataToName = Utility.Attributes.AliasAttribute.GetSerializeMap(valueType);
                            if (dataToName.TryGetValue(value, out string v))
                                hw.WriteAttribute(rootH5Group, name, v);
                            else
                                _logger.LogWarning("Cannot serialize Enum: {value} (Is this a valid enumerated state?)", value);
                        }
                        else if(valueType.IsPrimitive)
                        {
                            // Only bool, byte, short, int, long, float and double are written;
                            // other primitives such as char or uint are logged and skipped.
                            if (valueType == typeof(bool))
                                hw.WriteAttribute(rootH5Group, name, (value as bool?).Value);
                            else if (valueType == typeof(byte))
                                hw.WriteAttribute(rootH5Group, name, (value as byte?).Value);
                            else if (valueType == typeof(short))
                                hw.WriteAttribute(rootH5Group, name, (value as short?).Value);
                            else if (valueType == typeof(int))
                                hw.WriteAttribute(rootH5Group, name, (value as int?).Value);
                            else if (valueType == typeof(long))
                                hw.WriteAttribute(rootH5Group, name, (value as long?).Value);
                            else if (valueType == typeof(float))
                                hw.WriteAttribute(rootH5Group, name, (value as float?).Value);
                            else if (valueType == typeof(double))
                                hw.WriteAttribute(rootH5Group, name, (value as double?).Value);
                            else
                                _logger.LogWarning("Type not supported for auto serialization: {propName}", valueType.FullName);
                        }
                        else if(valueType == typeof(DateTime))
                        {
                            DateTime v = (value as DateTime?).Value;

                            // Stored as the ToBinary long, which Read turns back with FromBinary.
                            // The " (DESC)" attribute holds text in the current culture's format
                            // and is not used by Read.
                            hw.WriteAttribute(rootH5Group, name, v.ToBinary());
                            hw.WriteAttribute(rootH5Group, name + " (DESC)", v.ToString());
                        }
                        else
                        {
                            // Any other type needs a serializer registered for the exact declared
                            // type, or the write throws.
                            H5Serializer serializer = H5Serializers.TryGet(valueType);

                            if (serializer == null)
                                throw new NotSupportedException("Auto serialized properties must be primitives, strings, or enums. If you have a custom type, you can call Register");

                            serializer.Write(hw, rootH5Group, name, value);
                        }
                    }
                    else if(attribute is ComplexColumnAttribute cc)
                    {
                        Type nt = property.PropertyType;

                        // Nested names gain the column prefix and a space: prefix "",
                        // ColumnNamePrefix "Left" and nested key "Width" give "Left Width". A null
                        // nested object writes nothing.
                        string nextPrefix = cc.ColumnNamePrefix;
                        object nested = property.GetValue(instance);
                        if (nested != null)
                            Write(nested, hw, rootH5Group, prefix + nextPrefix + " ");
                    }
                }
            }
        }

        /// <summary>
        /// Returns false and changes nothing when the group is absent. Otherwise it returns true,
        /// even if keys were missing or mistyped, since those cases are only logged.
        /// </summary>
        public static bool Read<T>(T instance, H5Reader hr, string rootH5Group, string prefix = "")
        {
            if (instance == null)
                throw new ArgumentNullException(nameof(instance));

            if (hr == null)
                throw new ArgumentNullException(nameof(hr));

            if (!rootH5Group.EndsWith("/"))
                rootH5Group += "/";

            if (!hr.ExistsAsGroup(rootH5Group))
                return false;

            // Attribute names, types and values are read once up front, then looked up for each
            // property.
            Dictionary<string, Type> g = hr.GetAttributeNamesAndTypes(rootH5Group);
            Dictionary<string, object> allData = hr.ReadAllAttributes(rootH5Group);

            Type instanceType = instance.GetType();
            PropertyInfo[] properties = GetAllProperties(instanceType);
            foreach (var property in properties)
            {
                // Properties without a setter are skipped entirely, ComplexColumn ones included.
                if (!property.CanWrite)
                    continue;

                foreach (var attribute in property.GetCustomAttributes())
                {
                    if(attribute is MetadataAttribute md)
                    {
                        if (!string.IsNullOrEmpty(md.PathRelativeTarget))
                            throw new NotSupportedException("PathRelativeTarget is not supported.");

                        Type valueType = property.PropertyType;

                        string name = prefix + md.KeyName;

                        // With no attribute of exactly this name, a registered serializer may
                        // still read the value from the group, using the name as its prefix. A
                        // non-null result is assigned and the property is done.
                        if (!g.TryGetValue(name, out Type t))
                        {
                            // Check if we have a custom deserializer.
                            H5Serializer serializer = H5Serializers.TryGet(valueType);

                            if(serializer != null)
                            {
                                object serValue = serializer.Read(hr, rootH5Group, name);

                                if(serValue != null)
                                {
                                    property.SetValue(instance, serValue);
                                    continue;
                                }
                            }

                            // Missing non-optional keys are only logged.
                            // SetValueToDefaultIfKeyMissing, true unless turned off, then assigns
                            // null, which reflection turns into the default for value-type
                            // properties.
                            if (!md.Optional)
                                MissingKeyError(rootH5Group, name);

                            if (md.SetValueToDefaultIfKeyMissing)
                                property.SetValue(instance, null);
                        }
                        else if (valueType == typeof(string) || valueType == typeof(StringBuilder))
                        {
                            // A stored attribute of another type is logged as a type error, and
                            // the property keeps its value.
                            if (t == typeof(string))
                            {
                                string attrValue = allData[name] as string;

                                if (valueType == typeof(string))
                                    property.SetValue(instance, attrValue);
                                else
                                    property.SetValue(instance, new StringBuilder(attrValue));
                            }
                            else
                                KeyTypeError(rootH5Group, name, typeof(string), t);
                        }
                        else if(valueType.IsEnum)
                        {
                            if(t == typeof(string))
                            {
                                var dataToName = Utility.Attributes.AliasAttribute.GetDeserializeMap(valueType);
                                string attrValue = allData[name] as string;

                                // Text is mapped back through AliasAttribute's deserialize map;
                                // unknown text is logged and leaves the property unchanged.
                                if (dataToName.TryGetValue(attrValue, out object v))
                                    property.SetValue(instance, v);
                                else
                                {
                                    OnEnumParseError(name, attrValue, valueType);
                                }
                            }
                            else
                                KeyTypeError(rootH5Group, name, typeof(string), t);
                        }        
                        else if (valueType.IsPrimitive || valueType == typeof(DateTime))
                        {
                            // The stored type must equal the property type exactly, so an int
                            // attribute does not fill a long property.
                            if(t == valueType)
                            {
                                object attrValue = allData[name];
                                property.SetValue(instance, attrValue);
                            }
                            else if (t == typeof(long) && valueType == typeof(DateTime))
                            {
                                // A long stored for a DateTime is read as its binary form.
                                long v = (allData[name] as long?).GetValueOrDefault();
                                property.SetValue(instance, DateTime.FromBinary(v));
                            }
                            else
                                KeyTypeError(rootH5Group, name, valueType, t);
                        }
                        else
                        {
                            // Reached only when an attribute of this exact name exists. The
                            // serializer is required, and its result, null included, is assigned.
                            H5Serializer serializer = H5Serializers.TryGet(valueType);

                            if (serializer == null)
                                throw new NotSupportedException("Auto serialized properties must be primitives, strings, or enums. If you have a custom type, you can call Register");

                            object value = serializer.Read(hr, rootH5Group, name);
                            property.SetValue(instance, value);
                        }
                    }
                    else if(attribute is ComplexColumnAttribute cc)
                    {
                        Type nt = property.PropertyType;

                        string nextPrefix = cc.ColumnNamePrefix;
                        // A fresh instance always replaces the current value and is then filled
                        // from the same group under the longer prefix. The nested Read result is
                        // ignored.
                        ConstructorInfo ci = nt.GetConstructor(Type.EmptyTypes);
                        if(ci == null)
                            throw new InvalidOperationException(nt.ToString() + " must have a parameterless constructor to be build via the [ComplexColumn] attribute.");

                        property.SetValue(instance, ci.Invoke(null));
                        Read(property.GetValue(instance), hr, rootH5Group, prefix + nextPrefix + " ");
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Load problems reported through these helpers are logged at debug level only.
        /// </summary>
        private static void MissingKeyError(string grpName, string keyName)
        {
            _logger.LogDebug("Load Error: Non-Optional Attribute {grpName}[{keyName}] missing.", grpName, keyName);
        }

        private static void KeyTypeError(string grpName, string keyName, Type expected, Type actual)
        {
            _logger.LogDebug("Load Error: Non-Optional Attribute {grpName}[{keyName}] has an incorrect type. Expected: {expectedFullName}, Actual: {actualFullName}", grpName, keyName, expected.FullName, actual.FullName);
        }

        private static void OnEnumParseError(string colName, string value, Type enumType)
        {
            _logger.LogDebug("Loading Error: Column {colName} contains a value of {value} which could not be parsed as an instance of {enumName}", colName, value, enumType.FullName);
        }

        /// <summary>
        /// Includes non-public instance properties as well as public ones.
        /// </summary>
        private static PropertyInfo[] GetAllProperties(Type type)
        {
            return type.GetProperties(BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance);
        }
    }

    /// <summary>
    /// Registry of custom serializers keyed by exact type; the static constructor registers
    /// RasterDefinition and Extent before any lookup.
    /// </summary>
    public static class H5Serializers
    {
        private static Dictionary<Type, H5Serializer> _serializers;

        static H5Serializers()
        {
            _serializers = new Dictionary<Type, H5Serializer>();
            Register(typeof(Geospatial.Rasters.RasterDefinition), new H5RasterDefinitionSerializer());
            Register(typeof(Geospatial.Vectors.Extent), new H5ExtentSerializer());
        }

        public static void Register(Type t, H5Serializer serializer)
        {
            // Registering the same type again replaces the earlier serializer.
            _serializers[t] = serializer;
        }

        public static H5Serializer TryGet(Type t)
        {
            _serializers.TryGetValue(t, out H5Serializer ret);
            // Null when no serializer is registered for the type.
            return ret;
        }
    }

    /// <summary>
    /// A serializer stores one object in a group, with attrPrefix as the base of its attribute
    /// names, and reads it back. When the key is missing, H5Metadata treats a null from Read as
    /// nothing found.
    /// </summary>
    public abstract class H5Serializer
    {
        public abstract void Write(H5Writer hw, string group, string attrPrefix, object o);

        public abstract object Read(H5Reader hr, string group, string attrPrefix);
    }

    public class H5RasterDefinitionSerializer : H5Serializer
    {
        public override object Read(H5Reader hr, string group, string attrPrefix)
        {
            return HDF5VectorReader.TryReadRasterDefinition(hr, group, attrPrefix);
        }

        /// <summary>
        /// An object of another type is ignored without error.
        /// </summary>
        public override void Write(H5Writer hw, string group, string attrPrefix, object o)
        {
            if(o is Geospatial.Rasters.RasterDefinition raster)
            {
                HDF5VectorReader.WriteAttribute(hw, group, raster, attrPrefix);
            }
        }
    }

    public class H5ExtentSerializer : H5Serializer
    {
        public override object Read(H5Reader hr, string group, string attrPrefix)
        {
            return HDF5VectorReader.TryReadExtent(hr, group, attrPrefix);
        }

        /// <summary>
        /// Unlike the raster serializer, this one throws for an object of another type.
        /// </summary>
        public override void Write(H5Writer hw, string group, string attrPrefix, object o)
        {
            if(o is Geospatial.Vectors.Extent extent)
                HDF5VectorReader.WriteAttribute(hw, group, extent, attrPrefix);
            else
                throw new Exception("Object not of type Extent");
        }
    }
}
