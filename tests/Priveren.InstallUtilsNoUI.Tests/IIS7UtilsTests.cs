using System;
using System.IO;
using System.Xml;
using Xunit;

namespace Priveren.InstallUtilsNoUI.Tests
{
    public class IIS7UtilsTests : IDisposable
    {
        private readonly string root = Path.Combine(Path.GetTempPath(), "iis7utils-" + Guid.NewGuid().ToString("N"));
        private readonly string appHost;

        public IIS7UtilsTests()
        {
            Directory.CreateDirectory(root);
            appHost = Path.Combine(root, "applicationHost.config");
            File.WriteAllText(appHost,
                "<configuration><system.applicationHost><applicationPools /><sites><site name=\"DMZ\" id=\"3\">" +
                "<application path=\"/\"><virtualDirectory path=\"/\" physicalPath=\"" + root + "\" /></application>" +
                "</site></sites></system.applicationHost></configuration>");
            File.WriteAllText(Path.Combine(root, "web.config"), "<configuration />");
            Environment.SetEnvironmentVariable("MWA_APPLICATIONHOST_CONFIG", appHost);
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("MWA_APPLICATIONHOST_CONFIG", null);
            Directory.Delete(root, true);
        }

        private static XmlDocument Load(string path)
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(path);
            return doc;
        }

        [Fact]
        public void AppPoolAdd_AddsOncePerName()
        {
            IIS7Utils utils = new IIS7Utils();
            string err = "";
            Assert.Equal(1, utils.IIS7AppPoolAdd("", "Classic", "v4.0", ref err));
            Assert.Equal(0, utils.IIS7AppPoolAdd("DMZPool", "Classic", "v4.0", ref err));
            Assert.Equal(0, utils.IIS7AppPoolAdd("DMZPool", "Integrated", "v2.0", ref err));
            Assert.Contains("already exists", err);

            XmlNodeList pools = Load(appHost).SelectNodes("/configuration/system.applicationHost/applicationPools/add[@name='DMZPool']");
            Assert.Equal(1, pools.Count);
            Assert.Equal("Classic", ((XmlElement)pools[0]).GetAttribute("managedPipelineMode"));
            Assert.Equal("v4.0", ((XmlElement)pools[0]).GetAttribute("managedRuntimeVersion"));
        }

        [Fact]
        public void WebSiteFindFromPhysicalPath_ExpandsTheStoredVariable()
        {
            Environment.SetEnvironmentVariable("IIS7UTILS_TEST_ROOT", root);
            File.WriteAllText(appHost, File.ReadAllText(appHost).Replace("physicalPath=\"" + root, "physicalPath=\"%IIS7UTILS_TEST_ROOT%"));
            IIS7Utils utils = new IIS7Utils();
            string ids = "", err = "";
            Assert.Equal(0, utils.IIS7WebSiteFindFromPhysicalPath(root, 1, ref ids, ref err));
            Assert.Equal("|3|", ids);
        }

        [Fact]
        public void AddHandlerMapping_AddsThenUpdatesBySiteId()
        {
            IIS7Utils utils = new IIS7Utils();
            string err = "";
            Assert.Equal(5, utils.IIS7AddHandlerMapping("9", "/", "", "APILink", "apilink.aspx", "GET", "", "", "Unspecified", "Script", "integratedMode", ref err));
            Assert.Equal(0, utils.IIS7AddHandlerMapping("3", "/", "", "APILink", "apilink.aspx", "GET", "", "", "Unspecified", "Script", "integratedMode", ref err));
            Assert.Equal(0, utils.IIS7AddHandlerMapping("3", "/", "", "APILink", "apilink.aspx", "GET,POST", "", "", "Unspecified", "Script", "integratedMode", ref err));

            XmlNodeList handlers = Load(Path.Combine(root, "web.config")).SelectNodes("/configuration/system.webServer/handlers/add[@name='APILink']");
            Assert.Equal(1, handlers.Count);
            Assert.Equal("GET,POST", ((XmlElement)handlers[0]).GetAttribute("verb"));
        }

        [Fact]
        public void AddISAPIFilter_UpdateThatCannotBeSaved_ReturnsError()
        {
            string dll = Path.Combine(root, "filter.dll");
            File.WriteAllText(dll, "");
            IIS7Utils utils = new IIS7Utils();
            string err = "";
            Assert.Equal(0, utils.IIS7AddISAPIFilter("3", "DMZFilter", 1, dll, ref err));

            // Another program holds the configuration open for reading, so the update is not written.
            using (new FileStream(appHost, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                Assert.NotEqual(0, utils.IIS7AddISAPIFilter("3", "DMZFilter", 0, dll, ref err));
            }
            Assert.Contains("Failed to update", err);
        }
    }
}
