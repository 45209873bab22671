/*
 * Finds every concrete IFeatureToggle type in the executing assembly and in the assembly returned
 * by Assembly.GetCallingAssembly, creates one instance of each, and keeps them in a static
 * dictionary keyed by simple type name. The static constructor does this once, and ParseAssembly
 * can add more assemblies later. Queries then read each instance's FeatureEnabled value.
 */
using FeatureToggle.Core;
using ValvoVex.DMZ.Crosscutting.Contracts;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace ValvoVex.DMZ.Crosscutting.FeatureDiscoveryService
{
    public class FeatureDiscoveryService : IFeatureDiscoveryService
    {
        /// <summary>
        /// Keys omit the namespace, so when two toggle types share a simple name, only the first
        /// one parsed is kept.
        /// </summary>
        private static readonly Dictionary<string, IFeatureToggle> _featureToggles;

        static FeatureDiscoveryService()
        {
            _featureToggles = new Dictionary<string, IFeatureToggle>();
            var crossCuttingAssembly = Assembly.GetExecutingAssembly();
            var callingAssembly = Assembly.GetCallingAssembly();
            var assemblies = new Assembly[] {crossCuttingAssembly, callingAssembly};

            foreach (var assembly in assemblies)
            {
                ParseAssembly(assembly);
            }
        }

        public static void ParseAssembly(Assembly assembly)
        {
            if (assembly == null)
            {
                return;
            }

            var featureToggleTypes =
                assembly.GetTypes()
                    .Where(p => typeof(IFeatureToggle).IsAssignableFrom(p)
                                && !p.IsAbstract && !_featureToggles.ContainsKey(p.Name));
            foreach (var type in featureToggleTypes)
            {
                // Activator.CreateInstance needs a public parameterless constructor and throws
                // without one.
                _featureToggles.Add(type.Name, Activator.CreateInstance(type) as IFeatureToggle);
            }
        }

        public Dictionary<string, bool?> GetAllFeatures()
        {            
            return _featureToggles.ToDictionary(t => t.Key, t => t.Value?.FeatureEnabled);
        }

        public bool IsFeatureEnabled(string featureName)
        {
            // An unknown name gives false rather than throwing.
            return _featureToggles.ContainsKey(featureName) && _featureToggles[featureName].FeatureEnabled;
        }
    }
}
