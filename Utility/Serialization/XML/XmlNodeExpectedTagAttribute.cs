/*
 * Lets a class require attributes on its own XML element, with values taken from dot-separated
 * reflection paths on the object. Validate demands that each required attribute is present and
 * equal, ignoring case, to the text of its path value; Serialize writes those values onto an
 * element.
 */
using System;
using System.Reflection;
using System.Xml.Linq;
using Utility.Reflection;

namespace Utility.Serialization.XML;

[AttributeUsage(validOn: AttributeTargets.Class, AllowMultiple = true)]
public class XmlNodeExpectedTagAttribute : Attribute
{
    public string Tag { get;  }

    public string[] ValuePath { get; }

    public XmlNodeExpectedTagAttribute(string tag, string valuePath)
    {
        Tag = tag;
        ValuePath = valuePath.Split(".");
    }

    public object? GetValue(object context)
    {
        return ReflectionHelpers.EvaluatePath(context, ValuePath);
    }

    public static bool Validate(object context, XElement element)
    {
        var attributes = context.GetType().GetCustomAttributes<XmlNodeExpectedTagAttribute>(inherit: true);
        foreach (var expectedTag in attributes)
        {
            var tag = element.Attribute(expectedTag.Tag);
            if (tag == null)
            {
                return false;
            }

            var value = expectedTag.GetValue(context);
            // A path that yields null always fails, even when the attribute exists.
            if (value == null)
            {
                return false;
            }

            if (!value.ToString()!.Equals(tag.Value, StringComparison.CurrentCultureIgnoreCase))
            {
                return false;
            }
        }

        return true;
    }

    public static int Serialize(object context, XElement serializeTo)
    {
        var expectedCount = 0;
        var attributes = context.GetType().GetCustomAttributes<XmlNodeExpectedTagAttribute>();
        foreach (var expectedTag in attributes)
        {
            var value = expectedTag.GetValue(context);
            if (value != null)
            {
                expectedCount++;
            }
            // A null value passes through to SetAttributeValue, which removes any existing
            // attribute of that name, and it is not counted.
            serializeTo.SetAttributeValue(expectedTag.Tag, value);
        }

        // Returns how many attributes were written with non-null values.
        return expectedCount;
    }
}
