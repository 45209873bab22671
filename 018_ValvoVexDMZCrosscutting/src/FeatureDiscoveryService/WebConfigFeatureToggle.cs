/*
 * Base for toggles that read a key from the FeatureToggles config section, falling back to a
 * default when that section or key is absent.
 */
using FeatureToggle.Core;
using System;
using System.Linq;
using System.Web.Configuration;

namespace ValvoVex.DMZ.Crosscutting.FeatureDiscoveryService
{
    public abstract class WebConfigFeatureToggle : IFeatureToggle
    {
        protected WebConfigFeatureToggle(string configName, bool defaultEnabled)
        {
            if (WebConfigurationManager.GetSection(FeatureTogglesSectionName) is System.Collections.Specialized.NameValueCollection settings &&
                settings.AllKeys.Contains(configName))
            {
                var value = settings.Get(configName);
                // Only "true" (any case) or exactly "1" enables the toggle; a present value such
                // as "yes" or "0" disables it instead of using the default.
                FeatureEnabled = value.Equals("true", StringComparison.CurrentCultureIgnoreCase) || value.Equals("1");
            }
            else
            {
                FeatureEnabled = defaultEnabled;
            }
        }

        public bool FeatureEnabled { get; }
        private const string FeatureTogglesSectionName = "FeatureToggles";
    }
}
