/*
 * Camel-case JSON contract resolver that writes the Links property of resource models only while
 * the hypermedia feature toggle is enabled.
 */
using System.Reflection;
using FeatureToggle.Core;
using FeatureToggle.Core.Fluent;
using ValvoVex.DMZ.WebApi.Infrastructure.Features;
using ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia
{
    public class HypermediaFeatureContractResolver : CamelCasePropertyNamesContractResolver
    {
        protected override JsonProperty CreateProperty(MemberInfo member, MemberSerialization memberSerialization)
        {
            var property = base.CreateProperty(member, memberSerialization);

            if (typeof(IResourceModel).IsAssignableFrom(property.DeclaringType) && member.Name == "Links")
            {
                // The toggle is checked each time an instance is serialized, not when the contract
                // is cached; with HypermediaFeature returning false, Links is left out.
                property.ShouldSerialize =
                    instance => Is<HypermediaFeature>.Enabled;
            }

            return property;
        }
    }

}
