/*
 * Builds typed settings objects from the process-wide SystemSettings values and from registry
 * values read through RegUtility, and for gateway settings writes host key fingerprints back.
 * Callers ask for a type through GetConfiguration or SetConfiguration, and the type is looked up
 * in two static tables that map each settings class to its reader or writer. Readers build a new
 * object on every call, so changes made to a returned object have no effect until they are passed
 * to SetConfiguration. Writing is implemented only for GatewaySettings; the other registered
 * writers throw NotSupportedException.
 */
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Cryptography;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValvoVex.DMZ.Crosscutting.ConfigurationProvider
{
    public class DefaultConfigurationProvider : IConfigurationProvider
    {
        /// <summary>
        /// Keyed by the exact requested type, so asking for a subclass or an interface of a
        /// registered settings class finds no reader.
        /// </summary>
        private static readonly Dictionary<Type, Func<object>> _settingReaders =
            new Dictionary<Type, Func<object>>
            {
                {typeof(AzureBlobSettings), ReadAzureBlobSettings},
                {typeof(DmzFilesSettings), ReadDmzFilesSettings},
                {typeof(GatewaySettings), ReadGatewaySettings},
                {typeof(EmailNotificationSettings), ReadEmailNotificationSettings},
                {typeof(KeyManagementServiceSettings), ReadKeyManagementServiceSettings}
            };

        private static readonly Dictionary<Type, Action<object>> _settingWriters =
            new Dictionary<Type, Action<object>>
            {
                {typeof(AzureBlobSettings), WriteAzureBlobSettings},
                {typeof(DmzFilesSettings), WriteDmzFilesSettings},
                {typeof(GatewaySettings), WriteGatewaySettings},
                {typeof(EmailNotificationSettings), WriteEmailNotificationSettings},
                {typeof(KeyManagementServiceSettings), WriteKeyManagementServiceSettings}
            };

        /// <summary>
        /// Returns null for any type without a reader; the `as` cast would also give null if a
        /// reader's result did not match T.
        /// </summary>
        public T GetConfiguration<T>() where T : class
        {
            object readValue = null;
            if (_settingReaders.TryGetValue(typeof(T), out Func<object> reader))
            {
                readValue = reader.Invoke();
            }

            return readValue as T;
        }

        /// <summary>
        /// An unregistered type is silently ignored, but a registered type whose writer is not
        /// implemented throws NotSupportedException.
        /// </summary>
        public void SetConfiguration<T>(T newConfiguration) where T : class
        {
            if (_settingWriters.TryGetValue(typeof(T), out Action<object> writer))
            {
                writer.Invoke(newConfiguration);
            }
        }

        private static AzureBlobSettings ReadAzureBlobSettings()
        {
            return new AzureBlobSettings
            {
                IsEnabled = SystemSettings.FilesystemType == FilesystemTypes.AzureBlockBlob,
                Account = SystemSettings.AzureBlobStorageAccount,
                Container = SystemSettings.AzureBlobContainer,
                Key = SystemSettings.AzureBlobKey,
                MaxBlockBytes = SystemSettings.AzureBlobMaxBlockBytes,
                CustomConnectionString = SystemSettings.AzureBlobCustomConnectionString
            };
        }

        private static void WriteAzureBlobSettings(object newSettings)
        {
            throw new NotSupportedException();
        }

        private static DmzFilesSettings ReadDmzFilesSettings()
        {
            return new DmzFilesSettings
            {
                FilesBaseDir = SystemSettings.FilesBaseDir,
                WebBaseDir = SystemSettings.WebRoot,
                DisableEncryption = SystemSettings.DisableEncryption
            };
        }

        private static void WriteDmzFilesSettings(object newSettings)
        {
            throw new NotSupportedException();
        }

        private static GatewaySettings ReadGatewaySettings()
        {
            // Both ranges are inclusive, so start 8443 and end 8445 give a size of 3; an end below
            // start minus one makes the count negative and Enumerable.Range throws.
            var httpPortRangeSize = SystemSettings.GatewayHttpsTunnelPortRangeEnd -
                                    SystemSettings.GatewayHttpsTunnelPortRangeStart + 1;
            var passivePortRangeSize = SystemSettings.LocalFtpPassivePortRangeEnd -
                                       SystemSettings.LocalFtpPassivePortRangeStart + 1;
            return new GatewaySettings
            {
                Enabled = SystemSettings.GatewayEnabled,
                GatewayHosts = ParseGatewayHostSettings(SystemSettings.GatewayHost,
                    SystemSettings.GatewayHostKeyFingerprint),
                GatewaySshPort = SystemSettings.GatewaySshPort,
                GatewaySshPrivateKey = SystemSettings.GatewaySshPrivateKey,
                HttpPortForwardRange = Enumerable.Range(SystemSettings.GatewayHttpsTunnelPortRangeStart, httpPortRangeSize)
                    .Select(httpPort => new GatewayForwardedPortSettings
                    {
                        Enabled = SystemSettings.GatewayHttpsTunnelEnabled,
                        RemotePort = httpPort,
                        LocalPort = SystemSettings.LocalHttpPort
                    }).ToArray(),
                SshPortForward = new GatewayForwardedPortSettings
                {
                    Enabled = SystemSettings.GatewaySshTunnelEnabled,
                    RemotePort = SystemSettings.GatewaySshTunnelPort,
                    LocalPort = SystemSettings.LocalSshPort
                },
                FtpsPortForward = new GatewayForwardedPortSettings
                {
                    Enabled = SystemSettings.GatewayFtpTunnelEnabled,
                    RemotePort = SystemSettings.GatewayFtpTunnelPort,
                    LocalPort = SystemSettings.LocalFtpImplicitPort
                },
                FtpPassivePortForwardRange =
                    Enumerable.Range(SystemSettings.LocalFtpPassivePortRangeStart, passivePortRangeSize)
                        .Select(passivePort => new GatewayForwardedPortSettings
                        {
                            Enabled = SystemSettings.GatewayFtpTunnelEnabled,
                            RemotePort = passivePort,
                            LocalPort = passivePort
                        }).ToArray()
            };
        }

        private static IEnumerable<string> ParseGatewayHosts(string hostNamesString)
        {
            // Empty entries are kept, so a trailing comma yields a host name of "".
            return hostNamesString.Split(',').Select(s => s.Trim());
        }

        private static GatewayHostSettings[] ParseGatewayHostSettings(string hostNamesString,
            string hostKeyFingerprintsString)
        {
            var hostNames = ParseGatewayHosts(hostNamesString);
            var hostKeys = new Dictionary<string, string>();
            // The fingerprint string is a comma-separated list of name;fingerprint pairs.
            // Splitting with a limit of 2 lets a fingerprint contain further semicolons. Each
            // entry must contain a semicolon, and a repeated host name makes ToDictionary throw.
            if (!string.IsNullOrEmpty(hostKeyFingerprintsString))
            {
                hostKeys = hostKeyFingerprintsString.Split(',').Select(s => s.Split(";".ToCharArray(), 2))
                    .ToDictionary(a => a[0], a => a[1]);
            }

            // Pair names are not trimmed and matching is case-sensitive, so " b;X" does not match
            // the trimmed host "b". Hosts without a pair get string.Empty.
            var hostSettings = hostNames.Select(hostName => new GatewayHostSettings
                {HostName = hostName, HostKeyFingerprint = hostKeys.ContainsKey(hostName) ? hostKeys[hostName] : string.Empty});
            return hostSettings.ToArray();
        }

        /// <summary>
        /// Only fingerprints are stored. The host list comes from the current
        /// SystemSettings.GatewayHost, not from the passed settings.
        /// </summary>
        private static void WriteGatewaySettings(object newSettings)
        {
            var gatewaySettings = (GatewaySettings) newSettings;
            var hostNames = ParseGatewayHosts(SystemSettings.GatewayHost).ToArray();
            // Hosts with an empty fingerprint are left out, which removes their stored pair; a
            // repeated host name in the passed settings makes ToDictionary throw.
            var hostKeys = gatewaySettings.GatewayHosts.Where(h => !string.IsNullOrEmpty(h.HostKeyFingerprint)).ToDictionary(h => h.HostName, h => h.HostKeyFingerprint);
            // The output follows the order of the stored host list and drops hosts it does not
            // contain: with GatewayHost "a, b" and passed fingerprints a→X, c→Y, the stored value
            // is "a;X".
            var hostKeyFingerprint = string.Join(",",
                hostNames.Where(h => hostKeys.ContainsKey(h)).Select(hostName => hostName + ";" + hostKeys[hostName]));
            RegUtility.SetSILRegValue("Gateway", "HostKeyFingerprint", hostKeyFingerprint);
        }

        private static EmailNotificationSettings ReadEmailNotificationSettings()
        {
            // Missing registry values fall back to the given defaults, such as port 25 and a 30
            // second timeout.
            var remoteEmailSettings = new EmailNotificationSettings
            {
                SmtpServer = RegUtility.GetSILRegValueDef("EmailServer"),
                SmtpPort = RegUtility.GetSILRegIntValue("EmailServerPort", 25),
                SmtpConnectionTimeoutSeconds = RegUtility.GetSILRegIntValue("EmailServerConnectionTimeout", 30),
                SmtpUsername = RegUtility.GetSILRegValueDef("EmailServerAccount"),
                AlertNotificationToAddress =
                    RegUtility.GetSILRegValueDef("EmailAddrForErrors"),
                AlertNotificationFromAddress = RegUtility.GetSILRegValueDef("EmailAddrAutomation",
                    "alerts@vendor.example"),
                EnableSsl = RegUtility.GetSILRegIntValue("EmailServerSSL", 0) == 1,
                IgnoreCertErrors = RegUtility.GetSILRegIntValue("EmailServerIgnoreCertErrors", 0) == 1
            };
            string encPassword = RegUtility.GetSILRegValueDef("EmailServerPwd");
            // When no encrypted password is stored, SmtpPassword keeps the default value from the
            // EmailNotificationSettings constructor.
            if (!string.IsNullOrEmpty(encPassword))
            {
                var sKey = CGKI.GKIS(3960369033076850811L, 3433965075738782673L, 2154737929165505311L,
                    8884162516603350226L, 2009012712797093812L);
                remoteEmailSettings.SmtpPassword = Encryption.DecryptStringUTF8(encPassword, sKey);
            }

            return remoteEmailSettings;
        }

        private static void WriteEmailNotificationSettings(object newSettings)
        {
            throw new NotSupportedException();
        }

        private static KeyManagementServiceSettings ReadKeyManagementServiceSettings()
        {
            var kmsSettings = new KeyManagementServiceSettings
            {
                ApiServerPort = RegUtility.GetSILRegIntValue("KeyManagementService",
                    "ApiServerPort", 3501)
            };
            // A stored port that IPUtility rejects is replaced with the same default used when the
            // value is missing, so callers always get a port that passes this check.
            if (!IPUtility.IsValidIpPortRange(kmsSettings.ApiServerPort, false))
            {
                kmsSettings.ApiServerPort = 3501;
            }

            return kmsSettings;
        }

        private static void WriteKeyManagementServiceSettings(object newSettings)
        {
            throw new NotSupportedException();
        }
    }
}
