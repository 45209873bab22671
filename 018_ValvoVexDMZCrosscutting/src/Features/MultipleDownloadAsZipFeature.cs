/*
 * Toggle read from the MultipleDownloadAsZipFeature config key; it stays on when that key or the
 * section is absent.
 */
using ValvoVex.DMZ.Crosscutting.FeatureDiscoveryService;

namespace ValvoVex.DMZ.Crosscutting.Features
{
    public class MultipleDownloadAsZipFeature : WebConfigFeatureToggle
    {
        public new static string Name { get; } = "MultipleDownloadAsZipFeature";
        private const bool DefaultEnabled = true;
        public MultipleDownloadAsZipFeature() : base(Name, DefaultEnabled){}
    }
}
