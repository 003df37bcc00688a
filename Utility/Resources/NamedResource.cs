/*
 * Wraps resource names in a struct that converts implicitly to and from string, and bundles a
 * resource name with a state and optional modifiers into a query.
 */
using System.Collections.Generic;

namespace Utility.Resources;

public readonly struct NamedResource
{
    public string ResourceName { get; }

    public NamedResource(string resourceName)
    {
        ResourceName = resourceName;
    }

    public static implicit operator string(NamedResource resource)
    {
        return resource.ResourceName;
    }

    /// <summary>
    /// A plain string can be passed wherever a NamedResource is expected.
    /// </summary>
    public static implicit operator NamedResource(string resourceName)
    {
        return new NamedResource(resourceName); 
    }
}

public readonly struct ResourceQuery
{
    public string Resource { get; }

    public ResourceState State { get; }

    public List<ResourceModifier> Modifiers { get; }

    public ResourceQuery(string resource, ResourceState state = ResourceState.Default, List<ResourceModifier> modifiers = null)
    {
        Resource = resource;
        // Modifiers stays null when the caller omits it.
        Modifiers = modifiers;
        State = state;
    }
}
