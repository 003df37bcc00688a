using System;

namespace Utility.Extensions
{
    /// <summary> 
    /// Provides advanced introspection for System.Types. 
    /// </summary> 
    public static class TypeHelperExtensions
    {
        /// <summary>
        /// Returns the type a collection, containing this type, would enumerate over i.e. returns the element type of arrays, enumerables, etc. or null if it's not enumerable at all. 
        /// </summary> 
        public static Type GetEnumeratedType(this Type type)
        {
            Type eType = type.GetElementType();
            if (null != eType)
            {
                return eType;
            }

            Type[] types = type.GetGenericArguments();
            if (types.Length > 0)
            {
                return types[0];
            }
            
            return null;
        }

        /// <summary>
        /// Walks the base chain comparing open generic definitions, so List&lt;int&gt; matches
        /// typeof(List&lt;&gt;). Interfaces are not checked.
        /// </summary>
        public static bool IsSubclassOfRawGeneric(this Type toCheck, Type targetParent)
        {
            while (toCheck != null && toCheck != typeof(object))
            {
                var cur = toCheck.IsGenericType ? toCheck.GetGenericTypeDefinition() : toCheck;
                if (targetParent == cur)
                {
                    return true;
                }

                toCheck = toCheck.BaseType;
            }
            return false;
        }
    }
}
