/*
 * Marks a controller or action, possibly more than once, with a feature name.
 * IgnoreApiDocumentUnlessFeatureFilter removes its route from the Swagger document while that
 * feature is disabled.
 */
using System;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Swagger.Filters
{
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Method, AllowMultiple = true)]
    public class IgnoreApiDocumentUnlessFeatureAttribute : Attribute
    {
        public string FeatureName { get; }

        public IgnoreApiDocumentUnlessFeatureAttribute(string featureName)
        {
            FeatureName = featureName;
        }
    }
}
