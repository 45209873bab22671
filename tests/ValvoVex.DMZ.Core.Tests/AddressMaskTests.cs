using Xunit;

namespace ValvoVex.DMZ.Core.Tests
{
    public class AddressMaskTests
    {
        [Theory]
        [InlineData("*", "anything.example", true)]
        [InlineData("10.1.*.5", "10.1.200.5", true)]
        [InlineData("10.1.*.5", "10.2.200.5", false)]
        [InlineData("10.1.*.5", "10.1.3.7", false)]
        [InlineData("fe80:*:0:0:0:0:0:1", "fe80:5::2", false)]
        [InlineData("10.1.2.10-20", "10.1.2.15", true)]
        [InlineData("10.1.2.10-20", "10.1.2.21", false)]
        [InlineData("10.1.2.10-20", "not-an-address", false)]
        [InlineData("*.example.com", "HOST.Example.com", true)]
        [InlineData("*.example.com", "host.example.com.other.net", false)]
        [InlineData("web*.example.com", "web-1.example.com", false)]
        [InlineData("fe80:0:0:0:0:0:0:*", "fe80::1", true)]
        public void MasksMatchAddressesAndHosts(string mask, string address, bool expected)
        {
            Assert.Equal(expected, AddressMask.Parse(mask).IsMatch(address));
        }
    }
}
