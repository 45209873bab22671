/*
 * Toggle read from the KeyRotationFeature config key; it stays on when that key or the section is
 * absent.
 */
using ValvoVex.DMZ.Crosscutting.FeatureDiscoveryService;

namespace ValvoVex.DMZ.Crosscutting.Features
{
    public class KeyRotationFeature : WebConfigFeatureToggle
    {
        public new static string Name { get; } = "KeyRotationFeature";
        private const bool DefaultEnabled = true;
        public KeyRotationFeature() : base(Name, DefaultEnabled){}
    }
}
