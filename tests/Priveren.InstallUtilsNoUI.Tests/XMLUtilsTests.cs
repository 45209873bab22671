using System;
using System.IO;
using Xunit;

namespace Priveren.InstallUtilsNoUI.Tests
{
    public class XMLUtilsTests : IDisposable
    {
        private readonly string file = Path.Combine(Path.GetTempPath(), "xmlutils-034-" + Guid.NewGuid().ToString("N") + ".xml");

        public void Dispose()
        {
            File.Delete(file);
        }

        [Fact]
        public void FindsNodesFromTheRootAndSkipsChildrenWithoutTheAttribute()
        {
            XMLUtils utils = new XMLUtils();
            string props = "", value = "", err = "";
            File.WriteAllText(file, "<config xmlns=\"urn:dmz\"><item key=\"a\" /></config>");
            Assert.Equal(0, utils.XMLGetNodeProperties(file, "urn:dmz", "/config/item", ref props, ref err));
            Assert.Contains("key=a", props);
            Assert.Equal(0, utils.XMLGetNodeValue(file, "urn:dmz", "/config", "", "", "item", "key", "a", ref value, ref err));

            File.WriteAllText(file, "<config><group><item>x</item><item key=\"b\">2</item></group></config>");
            Assert.Equal(0, utils.XMLGetNodeValue(file, "", "/config/group", "", "", "item", "key", "b", ref value, ref err));
            Assert.Equal("2", value);
        }
    }
}
