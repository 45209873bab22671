using System;
using System.Diagnostics;
using System.IO;
using System.Xml;
using Xunit;

namespace Priveren.Web.Administration.Tests
{
    public class UpdateWebConfigTests
    {
        // The program runs from a copy of its own folder: under Mono, System.Web maps the site's
        // path to the program's own .exe.config, which its XML steps then edit.
        [Fact]
        public void Program_WritesHandlerMappingsIntoTheApplicationsWebConfig()
        {
            string root = Path.Combine(Path.GetTempPath(), "webadmin-" + Guid.NewGuid().ToString("N"));
            string bin = Path.Combine(root, "bin");
            string site = Path.Combine(root, "site");
            Directory.CreateDirectory(bin);
            Directory.CreateDirectory(site);
            string here = AppDomain.CurrentDomain.BaseDirectory;
            foreach (string f in new[] { "Priveren.Web.Administration.exe", "Microsoft.Web.Administration.dll" })
                File.Copy(Path.Combine(here, f), Path.Combine(bin, f));
            string appHost = Path.Combine(root, "applicationHost.config");
            File.WriteAllText(appHost,
                "<configuration><system.applicationHost><sites><site name=\"DMZ\" id=\"1\">" +
                "<application path=\"/\"><virtualDirectory path=\"/\" physicalPath=\"" + site + "\" /></application>" +
                "</site></sites></system.applicationHost></configuration>");
            File.WriteAllText(Path.Combine(site, "web.config"),
                "<configuration><system.webServer><handlers><add name=\"APILinkHandler_Integrated\" path=\"old.aspx\" /></handlers></system.webServer></configuration>");

            bool mono = Type.GetType("Mono.Runtime") != null;
            string exe = Path.Combine(bin, "Priveren.Web.Administration.exe");
            ProcessStartInfo psi = new ProcessStartInfo(mono ? "mono" : exe, (mono ? "\"" + exe + "\" " : "") + "DMZ /");
            psi.EnvironmentVariables["MWA_APPLICATIONHOST_CONFIG"] = appHost;
            Assert.Contains("Succeeded", TestProgram.Run(psi));

            XmlDocument doc = new XmlDocument();
            doc.Load(Path.Combine(site, "web.config"));
            XmlNodeList apiLink = doc.SelectNodes("/configuration/system.webServer/handlers/add[@name='APILinkHandler_Integrated']");
            Assert.Equal(1, apiLink.Count);
            Assert.Equal("apilink.aspx", ((XmlElement)apiLink[0]).GetAttribute("path"));
            XmlElement first = (XmlElement)doc.SelectSingleNode("/configuration/system.webServer/handlers/add[1]");
            Assert.Equal("Download_Integrated", first.GetAttribute("name"));
            Assert.NotNull(doc.SelectSingleNode("/configuration/system.web/httpHandlers/add[@path='apilink.aspx']"));
            Assert.Equal("false", ((XmlElement)doc.SelectSingleNode("/configuration/system.webServer/validation")).GetAttribute("validateIntegratedModeConfiguration"));
            Assert.NotNull(doc.SelectSingleNode("/configuration/system.webServer/staticContent/mimeMap[@fileExtension='.json']"));
            Directory.Delete(root, true);
        }
    }
}
