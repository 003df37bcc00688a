/*
 * Lets a class declare, one attribute per rule, which named XML element must sit at a given
 * position in its parent array and, optionally, what attribute value that ancestor must carry.
 * Validate checks every rule against the array and fails on the first broken one.
 */
using System;
using System.Reflection;
using System.Xml.Linq;
using Utility.Reflection;

namespace Utility.Serialization.XML;

[AttributeUsage(validOn: AttributeTargets.Class, AllowMultiple = true)]
public class XmlNodeExpectedAncestorAttribute : Attribute
{
    public string NodeName { get; }

    public int AncestorIndex { get; }

    /// <summary>
    /// Works together with ExpectedTagValuePath; if either is null or empty, only the ancestor's
    /// name is checked.
    /// </summary>
    public string? ExpectedTag { get; set; } = null;

    /// <summary>
    /// A dot-separated path evaluated on the context object by ReflectionHelpers; its ToString is
    /// compared with the ancestor's attribute, ignoring case.
    /// </summary>
    public string? ExpectedTagValuePath { get; set; } = null;

    public string? ConditionPath { get; set; } = null;

    public XmlNodeExpectedAncestorAttribute(string ancestorNodeName, int ancestorIndex)
    {
        NodeName = ancestorNodeName;

        AncestorIndex = ancestorIndex;
    }

    /// <summary>
    /// Returns true only when ConditionPath is non-empty and evaluates to a boolean false, and
    /// Validate then skips this rule; a null or non-boolean path value keeps the rule in force.
    /// </summary>
    public bool MeetsCondition(object context)
    {
        if (ConditionPath != null && !ConditionPath.Equals(""))
        {
            var pathValue = ReflectionHelpers.EvaluatePath(context, ConditionPath.Split("."));
            if (pathValue is bool meetsCondition)
            {
                if (!meetsCondition)
                {
                    return true;
                }
            }
        }

        return false;
    }

    public static bool Validate(object context, XElement[] parents)
    {
        var attributes = context.GetType().GetCustomAttributes<XmlNodeExpectedAncestorAttribute>(inherit: true);
        foreach (var ancestorAttribute in attributes)
        {
            // The index bound is checked before the condition, so a rule whose condition switches
            // it off still fails when the parent array is too short.
            if (ancestorAttribute.AncestorIndex >= parents.Length)
            {
                return false;
            }

            // Skips only this ancestor attribute; the remaining ones are still checked.
            if (ancestorAttribute.MeetsCondition(context))
            {
                continue;
            }

            var ancestor = parents[ancestorAttribute.AncestorIndex];
            // Element names are compared by local name only, ignoring the namespace, and
            // case-sensitively.
            if (ancestor.Name.LocalName.Equals(ancestorAttribute.NodeName) == false)
            {
                return false;
            }
            else
            {
                // Without both a tag and a value path the name match is enough for this attribute,
                // and the remaining attributes are still checked.
                if (ancestorAttribute.ExpectedTag == null ||
                    ancestorAttribute.ExpectedTag.Equals("") ||
                    ancestorAttribute.ExpectedTagValuePath == null ||
                    ancestorAttribute.ExpectedTagValuePath.Equals(""))
                {
                    // no condition to validate
                    continue;
                }

                var attribute = ancestor.Attribute(ancestorAttribute.ExpectedTag);
                if (attribute == null)
                {
                    return false;
                }

                var pathValue = ReflectionHelpers.EvaluatePath(context,
                    ancestorAttribute.ExpectedTagValuePath.Split("."));
                if (pathValue == null || !pathValue.ToString()!.Equals(attribute.Value,
                        StringComparison.CurrentCultureIgnoreCase))
                {
                    return false;
                }
            }
        }

        // A class with no rules passes.
        return true;
    }
}
