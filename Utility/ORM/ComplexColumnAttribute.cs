/*
 * Attribute that marks a property as a complex column; the parameterless constructor leaves
 * ColumnNamePrefix null and Optional false.
 */
using System;

namespace Utility.ORM
{
    [AttributeUsage(AttributeTargets.Property)]
    public class ComplexColumnAttribute : Attribute
    {
        public bool Optional { get; set; }
        public string ColumnNamePrefix { get; set; }
        public ComplexColumnAttribute()
        {
        }

        public ComplexColumnAttribute(string namePrefix)
        {
            ColumnNamePrefix = namePrefix;
        }
    }

}
