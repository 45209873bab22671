using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using Newtonsoft.Json.Linq;
using Xunit;

namespace ValvoVex.DMZ.WebApi.Tests
{
    /// <summary>Calls of the hosted API with the token of another sign-on.</summary>
    public partial class HostedApi
    {
        /// <summary>The access token of a user (its login name and the tests' password) of the organization.</summary>
        public string TokenOf(string login, int orgId)
        {
            var answer = SendAs(null, HttpMethod.Post, "token", new StringContent($"grant_type=password&username={login}&password={Api.Password}&orgid={orgId}",
                Encoding.UTF8, "application/x-www-form-urlencoded"));
            Assert.True(answer.Status == HttpStatusCode.OK, answer.Status + " " + answer.Body);
            return (string)answer.Body["access_token"];
        }

        /// <summary>One request with that token (none when null).</summary>
        public (HttpStatusCode Status, JToken Body) SendAs(string token, HttpMethod method, string path, HttpContent content = null)
        {
            var handler = new HttpClientHandler { ServerCertificateCustomValidationCallback = (m, c, ch, e) => true };
            using (var client = new HttpClient(handler) { BaseAddress = _client.BaseAddress })
            {
                var request = new HttpRequestMessage(method, path) { Content = content };
                if (token != null)
                {
                    request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", token);
                }
                var answer = client.SendAsync(request).Result;
                string text = answer.Content.ReadAsStringAsync().Result;
                return (answer.StatusCode, text.StartsWith("{") ? JToken.Parse(text) : null);
            }
        }
    }
}
