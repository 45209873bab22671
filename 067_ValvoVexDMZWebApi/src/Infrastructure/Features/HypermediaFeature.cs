/*
 * Feature toggle for hypermedia links, fixed to disabled in code.
 */
using FeatureToggle.Core;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Features
{
    public class HypermediaFeature : IFeatureToggle
    {
        public bool FeatureEnabled => false;
    }
}
