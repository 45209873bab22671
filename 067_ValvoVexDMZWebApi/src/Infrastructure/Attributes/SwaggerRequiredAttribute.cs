/*
 * Marker attribute for properties; it carries no data, so only its presence matters.
 */
using System;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Attributes
{
    [AttributeUsage(AttributeTargets.Property)]
    public class SwaggerRequiredAttribute : Attribute
    {
    }
}
