/*
 * Toggle read from the PublicDownloadLinkFeature config key; it stays off unless that key is
 * "true" or "1".
 */
using ValvoVex.DMZ.Crosscutting.FeatureDiscoveryService;

namespace ValvoVex.DMZ.Crosscutting.Features
{
    public class PublicDownloadLinkFeature : WebConfigFeatureToggle
    {
        public new static string Name { get; } = "PublicDownloadLinkFeature";
        private const bool DefaultEnabled = false;
        public PublicDownloadLinkFeature() : base(Name, DefaultEnabled) { }
    }
}
