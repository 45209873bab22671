/*
 * Reads a toggle from appSettings under ToggleConfigurationSettings.Prefix plus the toggle's
 * simple type name.
 */
using FeatureToggle.Core;
using System;
using System.Web.Configuration;

namespace ValvoVex.DMZ.Crosscutting.FeatureDiscoveryService
{
    public class WebSettingsProvider : IBooleanToggleValueProvider
    {
        public bool EvaluateBooleanToggleValue(IFeatureToggle toggle)
        {
            var key = ExpectedAppSettingsKeyFor(toggle);
            var value = GetConfigValue(key);

            // Only "True" in any case enables it; a missing key or "1" gives false, unlike
            // WebConfigFeatureToggle.
            return (null != value && value.Equals(bool.TrueString, StringComparison.InvariantCultureIgnoreCase));
        }

        private string GetConfigValue(string key)
        {
            return WebConfigurationManager.AppSettings[key];
        }

        private string ExpectedAppSettingsKeyFor(IFeatureToggle toggle)
        {
            return ToggleConfigurationSettings.Prefix + toggle.GetType().Name;
        }
    }
}
