using System;
using System.IO;
using System.Xml;
using Xunit;

namespace SecAuxNET.Tests
{
    public class IISConfigTests : IDisposable
    {
        private readonly string root = Path.Combine(Path.GetTempPath(), "h8-062-" + Guid.NewGuid().ToString("N"));
        private readonly string webConfig;
        private readonly string appHost;

        public IISConfigTests()
        {
            Directory.CreateDirectory(root);
            appHost = Path.Combine(root, "applicationHost.config");
            webConfig = Path.Combine(root, "web.config");
            File.WriteAllText(appHost,
                "<configuration><system.applicationHost><sites><site name=\"DMZ\" id=\"1\">" +
                "<application path=\"/\"><virtualDirectory path=\"/\" physicalPath=\"" + root + "\" /></application>" +
                "</site></sites></system.applicationHost></configuration>");
            Environment.SetEnvironmentVariable("MWA_APPLICATIONHOST_CONFIG", appHost);
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("MWA_APPLICATIONHOST_CONFIG", null);
            Directory.Delete(root, true);
        }

        private XmlDocument Load(string path)
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(path);
            return doc;
        }

        [Fact]
        public void SetCustomErrorPages_WritesBothErrorSectionsOnce()
        {
            IISConfig config = new IISConfig("DMZ", "");
            config.SetCustomErrorPages(404, "/error.aspx");
            config.Commit();
            IISConfig again = new IISConfig("DMZ", "");
            again.SetCustomErrorPages(404, "/error.aspx");
            again.Commit();

            XmlDocument doc = Load(webConfig);
            Assert.Equal(1, doc.SelectNodes("/configuration/system.webServer/httpErrors/remove[@statusCode='404']").Count);
            Assert.Equal("/error.aspx", ((XmlElement)doc.SelectSingleNode("/configuration/system.webServer/httpErrors/error[@statusCode='404']")).GetAttribute("path"));
            Assert.Equal("/error.aspx", ((XmlElement)doc.SelectSingleNode("/configuration/system.web/customErrors/error[@statusCode='404']")).GetAttribute("redirect"));
            Assert.True(IISConfig.WebsiteExists("DMZ"));
            Assert.False(IISConfig.WebsiteExists("NoSuchSite"));
        }

        [Fact]
        public void ResponseHeaders_AddThenRemove_AndAlternateHostNameGoesToApplicationHost()
        {
            IISConfig config = new IISConfig("DMZ", "");
            config.AddHTTPResponseHeader("X-Frame-Options", "DENY");
            config.AddHTTPResponseHeader("X-Powered-By", "ASP.NET");
            Assert.True(config.RemoveHTTPResponseHeader("X-Powered-By"));
            Assert.False(config.RemoveHTTPResponseHeader("X-Missing"));
            config.SetAlternateHostName("dmz.example.test");
            config.Commit();

            XmlDocument doc = Load(webConfig);
            XmlNodeList headers = doc.SelectNodes("/configuration/system.webServer/httpProtocol/customHeaders/add");
            Assert.Equal(1, headers.Count);
            Assert.Equal("X-Frame-Options", ((XmlElement)headers[0]).GetAttribute("name"));
            XmlElement runtime = (XmlElement)Load(appHost).SelectSingleNode("/configuration/location[@path='DMZ']/system.webServer/serverRuntime");
            Assert.Equal("dmz.example.test", runtime.GetAttribute("alternateHostName"));
        }
    }
}
