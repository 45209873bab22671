// Stand-in for the FeatureToggle NuGet package (namespaces FeatureToggle.Core and
// FeatureToggle.Core.Fluent), which no registry here serves. Only the members this project calls,
// written from those callers (018 WebConfigFeatureToggle/WebSettingsProvider, 067 Is<T>.Enabled).

namespace FeatureToggle.Core
{
    /// <summary>
    /// A feature switch; FeatureEnabled tells whether the feature is on.
    /// </summary>
    public interface IFeatureToggle
    {
        bool FeatureEnabled { get; }
    }

    /// <summary>
    /// Supplies the on/off value of a boolean toggle from some store.
    /// </summary>
    public interface IBooleanToggleValueProvider
    {
        bool EvaluateBooleanToggleValue(IFeatureToggle toggle);
    }

    /// <summary>
    /// Settings shared by the value providers.
    /// </summary>
    public static class ToggleConfigurationSettings
    {
        /// <summary>
        /// Prefix of the configuration key of a toggle; the key is the prefix plus the toggle's type name.
        /// </summary>
        public static string Prefix { get; set; } = "FeatureToggle.";
    }
}

namespace FeatureToggle.Core.Fluent
{
    /// <summary>
    /// Fluent check of a toggle type: Is&lt;T&gt;.Enabled creates the toggle and reads FeatureEnabled.
    /// </summary>
    public static class Is<T> where T : FeatureToggle.Core.IFeatureToggle, new()
    {
        public static bool Enabled => new T().FeatureEnabled;
    }
}
