/*
 * Repeatable property attribute that holds a single enum value.
 */
using System;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Attributes
{
    [AttributeUsage(AttributeTargets.Property, AllowMultiple = true)]
    public class SwaggerIncludeEnumValueAttribute : Attribute
    {
        public Enum Value;

        public SwaggerIncludeEnumValueAttribute(object value)
        {
            // A non-enum argument leaves Value null instead of throwing.
            Value = value as Enum;
        }
    }
}
