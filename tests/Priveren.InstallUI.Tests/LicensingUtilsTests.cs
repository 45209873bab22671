using System;
using System.IO;
using Xunit;

namespace Priveren.InstallUI.Tests
{
    public class LicensingUtilsTests
    {
        private static string WriteRegistration(params string[] lines)
        {
            string file = Path.GetTempFileName();
            File.WriteAllLines(file, lines);
            return file;
        }

        // The evaluation serial comes only from the licence service; its stand-in refuses, so no
        // serial or UAP is handed out.
        [Fact]
        public void RequestEvalSerialNumber_CompleteRegistration_ServiceRefuses()
        {
            string file = WriteRegistration("OfferingNumber=OFF-1", "RRN=42", "ProductVersion=13.0", "FirstName=Ann", "LastName=Lee",
                "Email=ann@example.test", "PhoneNumber=555", "CompanyName=Example", "CountryCode=US", "NumberOfDevices=10");
            string serial = "x", uap = "y", err = "";
            int result = new LicensingUtils().Licensing_RequestEvalSerialNumber(file, ref serial, ref uap, ref err);
            File.Delete(file);

            Assert.Equal(205, result);
            Assert.Equal("", serial);
            Assert.Equal("", uap);
        }

        [Fact]
        public void RequestEvalSerialNumber_RejectsMissingFileAndIncompleteData()
        {
            string serial = "", uap = "", err = "";
            LicensingUtils utils = new LicensingUtils();
            Assert.Equal(1, utils.Licensing_RequestEvalSerialNumber(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()), ref serial, ref uap, ref err));

            string file = WriteRegistration("OfferingNumber=OFF-1", "RRN=abc", "ProductVersion=13.0", "FirstName=Ann", "LastName=Lee",
                "Email=ann@example.test", "PhoneNumber=555", "CompanyName=Example", "CountryCode=US", "NumberOfDevices=10");
            int result = utils.Licensing_RequestEvalSerialNumber(file, ref serial, ref uap, ref err);
            File.Delete(file);
            Assert.Equal(4, result);
        }

        [Fact]
        public void RequestPluginEvalLicense_ChecksSerialAndNumbers_ThenServiceRefuses()
        {
            string err = "";
            LicensingUtils utils = new LicensingUtils();
            Assert.Equal(1, utils.Licensing_RequestPluginEvalLicense("1234", "42", "Plugin", "100", ref err));
            Assert.Equal(1, utils.Licensing_RequestPluginEvalLicense("123456789012345", "x", "Plugin", "100", ref err));
            Assert.Equal(2, utils.Licensing_RequestPluginEvalLicense("123456789012345ABCDEFGH", "42", "Plugin", "100", ref err));
            Assert.Contains("not available", err);
        }
    }

    public class DlgInitDataTests
    {
        [Fact]
        public void ProcessDlgInitData_SplitsPairsUnescapesPipesAndCountsDuplicates()
        {
            int duplicates = -1;
            var data = DlgFunctions.Helper_ProcessDlgInitData("Heading=Setup||Wizard|URL=a?b=c|Heading=Again|NoValue|=x", ref duplicates);

            Assert.Equal("Setup|Wizard", data["Heading"]);
            Assert.Equal("a?b=c", data["URL"]);
            Assert.Equal(1, duplicates);
            Assert.Equal(2, data.Count);
        }
    }
}
