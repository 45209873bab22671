/*
 * Toggle read from the CustomNotificationBrandingFeature config key; it stays on when the key is
 * absent or the section is missing.
 */
using ValvoVex.DMZ.Crosscutting.FeatureDiscoveryService;

namespace ValvoVex.DMZ.Crosscutting.Features
{
    public class CustomNotificationBrandingFeature : WebConfigFeatureToggle
    {
        public new static string Name { get; } = "CustomNotificationBrandingFeature";
        private const bool DefaultEnabled = true;
        public CustomNotificationBrandingFeature() : base(Name, DefaultEnabled) { }
    }
}
