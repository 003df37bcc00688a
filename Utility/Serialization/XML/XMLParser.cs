/*
 * Maps public properties and fields marked with XmlTagAttribute to and from the attributes of one
 * XML element, using reflection. Parse fills an object member by member, using the tag's
 * DefaultValue when an attribute is missing or cannot be converted, and leaves untagged members
 * and null results untouched. Serialize writes each tagged member whose value is non-null and
 * differs from its default, so a serialize-then-parse round trip restores omitted members from
 * their defaults. Only bool, string and enum members are converted; any other type falls back to
 * its default with a logged warning.
 */
using System;
using Microsoft.Extensions.Logging;
using System.Reflection;
using System.Xml.Linq;
using Utility.Logging;

namespace Utility.Serialization.XML;

public class XMLParser
{
    private static readonly ILogger _logger = LogHelper.GetLogger(nameof(XMLParser));

    /// <summary>
    /// T needs a public parameterless constructor; the new instance is then filled by the overload
    /// below.
    /// </summary>
    public static T? Parse<T>(XElement element) where T : class
    {
        var constructor = typeof(T).GetConstructor(Type.EmptyTypes)!;
        var obj = constructor.Invoke(null) as T;

        return Parse(obj!, element);
    }

    /// <summary>
    /// Properties are handled before fields; with forceResetToDefaults, every tagged member gets
    /// its DefaultValue regardless of the XML.
    /// </summary>
    public static T Parse<T>(T parseTo, XElement element, bool forceResetToDefaults = false) where T : class
    {
        foreach (var property in parseTo.GetType().GetProperties())
        {
            var tagAttribute = property.GetCustomAttribute<XmlTagAttribute>(inherit: true);
            var attributes = property.GetCustomAttributes();
            var value = ParseMember(element, tagAttribute, property.Name, property.PropertyType, forceResetToDefaults);
            // A null result comes from an untagged member or a null default, so the member keeps
            // its current value.
            if (value != null)
            {
                property.SetValue(parseTo, value);
            }
        }

        foreach (var field in parseTo.GetType().GetFields())
        {
            var tagAttribute = field.GetCustomAttribute<XmlTagAttribute>();
            var value = ParseMember(element, tagAttribute, field.Name, field.FieldType, forceResetToDefaults);
            if (value != null)
            {
                field.SetValue(parseTo, value);
            }
        }

        return parseTo;
    }

    private static object? ParseMember(XElement element, XmlTagAttribute? xmlTag, string memberName, Type memberType, bool forceDefault = false)
    {
        if (xmlTag == null)
        {
            return null;
        }

        if (forceDefault)
        {
            return xmlTag.DefaultValue;
        }

        // implicit value to check for existence
        var xmlValue = element.Attribute(xmlTag.Tag);
        if (xmlValue == null)
        {
            // A missing attribute is not logged; it simply means the default.
            return xmlTag.DefaultValue;
        }

        try
        {
            if (memberType.IsAssignableTo(typeof(bool)))
            {
                // bool.Parse accepts "true" or "false" in any case, with surrounding whitespace;
                // anything else throws and ends in the warning path.
                return bool.Parse(xmlValue.Value);
            }

            if (memberType.IsAssignableTo(typeof(string)))
            {
                return xmlValue.Value.ToString();
            }

            if (memberType.IsEnum)
            {
                try
                {
                    // Enum.TryParse accepts member names and numeric strings, case-sensitively by
                    // default; any failure is rethrown as an ArgumentException, which the outer
                    // catch absorbs before a warning is logged.
                    if (Enum.TryParse(memberType, xmlValue.Value.ToString(), out var enumValue))
                    {
                        return enumValue;
                    }

                    throw new ArgumentException($"The value '{xmlValue.Value}' is not a valid name for enum '{memberType.Name}'.");

                }
                catch (Exception e)
                {
                    throw new ArgumentException($"Failed to parse '{xmlValue.Value}' to the enum '{memberType.Name}'", e);
                }
            }


            // Any other member type, such as int, always ends in the warning path and gets its
            // default.
            throw new NotSupportedException();
        }

        // parse fail
        catch (Exception)
        { }

        _logger.LogWarning("Failed to parse xml member {member} with value {value} because it does not match the required type {type}",
            memberName, xmlValue.Value, memberType.ToString());
        return xmlTag.DefaultValue;
    }

    public static void Serialize<T>(T toSerialize, XElement element)
    {
        foreach (var property in toSerialize!.GetType().GetProperties())
        {
            var tagAttribute = property.GetCustomAttribute<XmlTagAttribute>(inherit: true);
            if (tagAttribute != null)
            {
                var value = property.GetValue(toSerialize);
                // The comparison uses the value's own Equals, so a boxed int 0 does not equal a
                // boxed long 0 default, and would be written.
                if (value != null && value.Equals(tagAttribute.DefaultValue) == false)
                {
                    // SetAttributeValue replaces an existing attribute of the same name.
                    element.SetAttributeValue(tagAttribute.Tag, value);
                }
            }
        }

        foreach (var field in toSerialize.GetType().GetFields())
        {
            var tagAttribute = field.GetCustomAttribute<XmlTagAttribute>();
            if (tagAttribute != null)
            {
                var value = field.GetValue(toSerialize);
                if (value != null && value.Equals(tagAttribute.DefaultValue) == false)
                {
                    element.SetAttributeValue(tagAttribute.Tag, value);
                }
            }
        }
    }
}
