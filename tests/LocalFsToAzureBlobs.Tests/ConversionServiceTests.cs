using System;
using System.IO;
using LocalFsToAzureBlobs.Conversion;
using LocalFsToAzureBlobs.Exceptions;
using Microsoft.Win32;
using ValvoVex.DMZ.Core;
using Xunit;

namespace LocalFsToAzureBlobs.Tests
{
    // The conversion's version gate and the settings it starts from, through ConversionService. The
    // copy itself goes to the public Azure endpoint that 026's factory builds from an account name
    // and key (032 sets no endpoint of its own), so it is not run here. The server's settings are in
    // a private Mono registry store (MONO_REGISTRY_PATH), read afresh in an application domain of
    // its own, as this process has already read the shared one.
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
    }
}
