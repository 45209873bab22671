using System;
using System.IO;
using LocalFsToAzureBlobs.Configuration;
using LocalFsToAzureBlobs.Conversion;
using LocalFsToAzureBlobs.Exceptions;
using Microsoft.Win32;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.FileSystem.Azure;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;
using Xunit;

namespace LocalFsToAzureBlobs.Tests
{
    // The conversion's version gate and the settings it starts from, through ConversionService, and
    // the conversion itself: 026's factory builds the Azure endpoint from the account name alone
    // (https://<account>.blob.core.windows.net), which Azurite answers for the test account here
    // (tests/ValvoVex.DMZ.Core.Tests/azurite.sh). The server's settings are in a private Mono
    // registry store (MONO_REGISTRY_PATH), read afresh in an application domain of its own, as
    // this process has already read the shared one.
    public class ConversionServiceTests
    {
        static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;
        static readonly string Root = Path.Combine(Bin, "server-032");

        static void CheckVersions()
        {
            var logger = new CommonLog();
            string results = "";
            foreach (string version in new[] { null, "12.5.0.0", "13.0.3.41" })
            {
                using (RegistryKey sil = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Standard Networks\siLock"))
                {
                    sil.SetValue("NonWebBaseDir", Path.Combine(Root, "nonweb"));
                    if (version == null)
                        sil.DeleteValue("Version", false);
                    else
                        sil.SetValue("Version", version);
                }
                try
                {
                    results += "ok:" + new ConversionService(logger).Config.BaseFilesPath;
                }
                catch (MissingVersionException)
                {
                    results += "missing|";
                }
                catch (UnsupportedVersionException ex)
                {
                    results += "below " + ex.MinimumRequiredVersion + "|";
                }
            }
            AppDomain.CurrentDomain.SetData("results", results);
        }

        [Fact]
        public void Conversion_RefusesAServerWithoutOrBelowVersion13_AndStartsFromTheServersFileStore()
        {
            if (Directory.Exists(Root)) Directory.Delete(Root, true);
            Directory.CreateDirectory(Path.Combine(Root, "registry"));
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
            AppDomain domain = AppDomain.CreateDomain("LocalFsToAzureBlobs", null, new AppDomainSetup { ApplicationBase = Bin });
            try
            {
                domain.DoCallBack(CheckVersions);
                Assert.Equal("missing|below 13.0.0|ok:" + Path.Combine(Root, "nonweb", "Files"), (string)domain.GetData("results"));
            }
            finally
            {
                AppDomain.Unload(domain);
            }
        }

        static readonly string AzureRoot = Path.Combine(Bin, "server-032-azure");

        static void Convert()
        {
            string files = Path.Combine(AzureRoot, "nonweb", "Files");
            Directory.CreateDirectory(Path.Combine(files, "3", "12"));
            File.WriteAllText(Path.Combine(files, "3", "12", "report.txt"), "quarterly report");
            File.WriteAllText(Path.Combine(files, "3", "SH"), "shared files of org 3");
            using (RegistryKey sil = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Standard Networks\siLock"))
            {
                sil.SetValue("NonWebBaseDir", Path.Combine(AzureRoot, "nonweb"));
                sil.SetValue("Version", "13.0.3.41");
            }
            var logger = new CommonLog();
            var service = new ConversionService(logger);
            service.Config.AzureAccountName = "vvblobtest";
            service.Config.AzureAccountKey = "JElKXpMo4LSQoqW7npfDp1SRoIkyOaIJ+KluHw6xk4I=";
            service.Config.AzureContainer = "vv032-test";
            service.InitializeFsAccess();
            service.InitializeAzureAccess();
            string result;
            try
            {
                service.DoConversion();
                result = "converted";
            }
            catch (NotSupportedException ex)
            {
                result = ex.Message;
            }
            // What the conversion copied, read back from the blob server.
            var provider = new ManualConfigurationProvider();
            provider.SetConfiguration(new AzureBlobSettings { Account = "vvblobtest", Key = service.Config.AzureAccountKey, Container = "vv032-test", MaxBlockBytes = 1024 });
            var azure = new AzureFileSystemFactory(logger, provider).Create();
            foreach (FilePath blob in new FilePath[] { new DataFilePath(new DataFolderPath(3), "report.txt"), new ShFilePath(3) })
                using (var reader = new StreamReader(azure.OpenRead(blob)))
                    result += "|" + reader.ReadToEnd();
            using (RegistryKey sil = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Standard Networks\siLock"))
            using (RegistryKey blobKey = sil.OpenSubKey("FSAzureBlockBlob"))
                result += "|" + service.Stage + "|" + sil.GetValue("FilesystemType") + "|" + blobKey.GetValue("Account") + "|" + (blobKey.GetValue("Key") ?? "no key");
            AppDomain.CurrentDomain.SetData("results", result);
        }

        // The files are copied and found on the blob server; the registry switch then stops where the
        // account key is to be encrypted with a hidden key (CGKI), after the file system type and
        // account are written.
        [Fact]
        public void Conversion_CopiesTheFileStoreToBlobStorage_AndStopsAtTheHiddenKeyOfTheRegistrySwitch()
        {
            if (Directory.Exists(AzureRoot)) Directory.Delete(AzureRoot, true);
            Directory.CreateDirectory(Path.Combine(AzureRoot, "registry"));
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(AzureRoot, "registry"));
            AppDomain domain = AppDomain.CreateDomain("LocalFsToAzureBlobs.Azure", null, new AppDomainSetup { ApplicationBase = Bin });
            try
            {
                domain.DoCallBack(Convert);
                Assert.Equal("CGKI.GKIS: hidden keys are not available in this build.|quarterly report|shared files of org 3|Registry|AzureBlockBlob|vvblobtest|no key",
                    (string)domain.GetData("results"));
            }
            finally
            {
                AppDomain.Unload(domain);
            }
        }
    }
}
