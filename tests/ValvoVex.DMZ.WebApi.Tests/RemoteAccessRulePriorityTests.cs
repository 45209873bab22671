using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using Xunit;

namespace ValvoVex.DMZ.WebApi.Tests
{
    public class RemoteAccessRulePriorityTests
    {
        [Fact]
        public void AddRule_WithPriorityLowest_GoesAfterEveryRuleOfItsPermitType()
        {
            var host = new HostedApi();
            string[] hosts = { "10.1.*", "10.2.*", "10.3.*", "10.4.*" };
            foreach (string h in hosts.Take(3))
            {
                var first = host.Send(HttpMethod.Post, "settings/security/remoteaccess/rules",
                    new StringContent($"{{\"rule\":\"Allow\",\"host\":\"{h}\",\"permitType\":\"EndUser\",\"priority\":\"Highest\"}}", Encoding.UTF8, "application/json"));
                Assert.True(first.Status == HttpStatusCode.Created, first.Status + " " + first.Body);
            }
            var lowest = host.Send(HttpMethod.Post, "settings/security/remoteaccess/rules",
                new StringContent($"{{\"rule\":\"Deny\",\"host\":\"{hosts[3]}\",\"permitType\":\"EndUser\",\"priority\":\"Lowest\"}}", Encoding.UTF8, "application/json"));
            Assert.True(lowest.Status == HttpStatusCode.Created, lowest.Status + " " + lowest.Body);
            Assert.Equal(hosts.Length.ToString(), (string)lowest.Body["priority"]);
        }
    }
}
