/*
 * Names the XML attribute a member maps to, and the default XMLParser uses when that attribute is
 * absent or unparseable, or the value is unchanged.
 */
using System;
using Utility.Attributes;

namespace Utility.Serialization.XML;

[AttributeUsage(AttributeTargets.Property | AttributeTargets.Field | AttributeTargets.Class)]
public class XmlTagAttribute : Attribute
{
    public string Tag { get; set; }

    public object DefaultValue { get; set; }

    public XmlTagAttribute(string tag)
    {
        Tag = tag;
    }
}
