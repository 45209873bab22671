/*
 * Toggle read from the ReactFileUploaderFeature config key; it stays on when that key or the
 * section is absent.
 */
using ValvoVex.DMZ.Crosscutting.FeatureDiscoveryService;

namespace ValvoVex.DMZ.Crosscutting.Features
{
    public class ReactFileUploaderFeature : WebConfigFeatureToggle
    {
        public new static string Name { get; } = "ReactFileUploaderFeature";
        private const bool DefaultEnabled = true;
        public ReactFileUploaderFeature() : base(Name, DefaultEnabled) { }
    }
}
