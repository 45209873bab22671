/*
 * Toggle read from the PackageClassificationTypeFeature config key; it stays on when that key or
 * the section is absent.
 */
using ValvoVex.DMZ.Crosscutting.FeatureDiscoveryService;

namespace ValvoVex.DMZ.Crosscutting.Features
{
    public class PackageClassificationTypeFeature : WebConfigFeatureToggle
    {
        public new static string Name { get; } = "PackageClassificationTypeFeature";
        private const bool DefaultEnabled = true;
        public PackageClassificationTypeFeature() : base(Name, DefaultEnabled) { }
    }
}
