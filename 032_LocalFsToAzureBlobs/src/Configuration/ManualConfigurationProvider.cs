using System;
using System.Collections.Generic;
using ValvoVex.DMZ.Crosscutting.Contracts;

// This is a custom implementation of IConfigurationProvider because D4FilesystemsRegistryConfigurationProvider assumes HKLM
// ValvoVex Transfer is using HKCU
namespace LocalFsToAzureBlobs.Configuration
{
    /// <summary>
    /// Keeps settings in memory keyed by type rather than reading them from the registry.
    /// </summary>
    internal class ManualConfigurationProvider : IConfigurationProvider
    {
        private readonly Dictionary<Type, object> _store = new Dictionary<Type, object>();

        public T GetConfiguration<T>() where T : class
        {
            // Returns null for a type that was never set.
            return _store.TryGetValue(typeof(T), out var val) ? val as T : null;
        }

        public void SetConfiguration<T>(T setting) where T : class
        {
            // Setting a type again replaces the earlier value.
            _store[typeof(T)] = setting;
        }
    }
}
