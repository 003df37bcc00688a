using System;

namespace Utility
{
    /// <summary>Functions and structures to help with type checking and casting.</summary>
    public static class Types
    {
        /// <summary>Check if an object's runtime type matches a specific type. E.g.,
        /// Types.Matches&lt;SomeType>(someObject).</summary>
        public static bool Matches<T>(Type other) { return typeof(T).IsAssignableFrom(other); }
    }
}
