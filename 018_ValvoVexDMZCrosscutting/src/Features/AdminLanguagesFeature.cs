/*
 * Toggle read from the AdminLanguagesFeature config key; it stays off unless that key is "true" or
 * "1".
 */
using ValvoVex.DMZ.Crosscutting.FeatureDiscoveryService;

namespace ValvoVex.DMZ.Crosscutting.Features
{
    public class AdminLanguagesFeature : WebConfigFeatureToggle
    {
        public new static string Name { get; } = "AdminLanguagesFeature";
        private const bool DefaultEnabled = false;
        public AdminLanguagesFeature() : base(Name, DefaultEnabled) { }
    }
}
