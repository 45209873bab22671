using System.Linq;
using Microsoft.Win32;
using ValvoVex.DMZ.Crosscutting.ConfigurationProvider;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;
using Xunit;

namespace ValvoVex.DMZ.Crosscutting.Tests
{
    /// <summary>
    /// Settings the tests write under the SIL registry root (Mono keeps HKLM as a folder tree;
    /// as root it is writable), each in a subkey of its own, removed afterwards.
    /// </summary>
    public class CrosscuttingTests
    {
        private const string Root = @"SOFTWARE\Standard Networks\siLock\";

        private static void DeleteSubKey(string name)
        {
            using (var sil = Registry.LocalMachine.OpenSubKey(Root, true))
                sil?.DeleteSubKeyTree(name, false);
        }

        [Fact]
        public void KeyManagementPortComesFromTheRegistryAndFallsBackWhenOutOfRange()
        {
            var provider = new DefaultConfigurationProvider();
            try
            {
                using (var kms = Registry.LocalMachine.CreateSubKey(Root + "KeyManagementService"))
                    kms.SetValue("ApiServerPort", 4567, RegistryValueKind.DWord);
                Assert.Equal(4567, provider.GetConfiguration<KeyManagementServiceSettings>().ApiServerPort);

                using (var kms = Registry.LocalMachine.CreateSubKey(Root + "KeyManagementService"))
                    kms.SetValue("ApiServerPort", 70000, RegistryValueKind.DWord);
                Assert.Equal(3501, provider.GetConfiguration<KeyManagementServiceSettings>().ApiServerPort);
            }
            finally
            {
                DeleteSubKey("KeyManagementService");
            }
        }

        [Fact]
        public void GatewayHostKeyFingerprintsAreSavedAndReadBackPerHost()
        {
            var provider = new DefaultConfigurationProvider();
            try
            {
                using (var gw = Registry.LocalMachine.CreateSubKey(Root + "Gateway"))
                    gw.SetValue("HostName", "gw1.example.test, gw2.example.test");

                var settings = provider.GetConfiguration<GatewaySettings>();
                settings.GatewayHosts[0].HostKeyFingerprint = "ssh-rsa 2048 aa:bb";
                provider.SetConfiguration(settings);

                using (var gw = Registry.LocalMachine.OpenSubKey(Root + "Gateway"))
                    Assert.Equal("gw1.example.test;ssh-rsa 2048 aa:bb", gw.GetValue("HostKeyFingerprint"));
                var hosts = provider.GetConfiguration<GatewaySettings>().GatewayHosts;
                Assert.Equal(new[] { "gw1.example.test", "gw2.example.test" }, hosts.Select(h => h.HostName));
                Assert.Equal(new[] { "ssh-rsa 2048 aa:bb", "" }, hosts.Select(h => h.HostKeyFingerprint));
            }
            finally
            {
                DeleteSubKey("Gateway");
            }
        }

        [Fact]
        public void FeaturesWithoutConfigurationTakeTheirDefaults()
        {
            var service = new FeatureDiscoveryService.FeatureDiscoveryService();
            Assert.True(service.IsFeatureEnabled("KeyRotationFeature"));
            Assert.False(service.IsFeatureEnabled("PublicDownloadLinkFeature"));
            Assert.False(service.IsFeatureEnabled("NoSuchFeature"));
            Assert.Equal(7, service.GetAllFeatures().Count);
        }
    }
}
