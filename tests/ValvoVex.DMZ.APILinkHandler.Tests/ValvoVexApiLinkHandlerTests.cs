using System;
using System.IO;
using System.Text;
using System.Web;
using System.Web.Hosting;
using Microsoft.Win32;
using ValvoVex.DMZ.Core;
using Xunit;

namespace ValvoVex.DMZ.APILinkHandler.Tests
{
    public class ValvoVexApiLinkHandlerTests
    {
        private const string SilRoot = @"SOFTWARE\Standard Networks\siLock";

        [Fact]
        public void PostedSessionIdBecomesTheSessionCookieAndTheRestOfTheQueryGoesToHuman()
        {
            var request = new FormRequest("lang=en&SessionId=fromquery&x=1", "SessionId=abc123");

            new ValvoVexApiLinkHandler().ProcessRequest(request.Context);

            Assert.Equal(302, request.Context.Response.StatusCode);
            Assert.Equal("/human.aspx?lang=en&x=1", request.Context.Response.RedirectLocation);
            Assert.Equal("abc123", request.Context.Response.Cookies["ASP.NET_SessionId"].Value);
        }

        [Fact]
        public void QueryStringSessionIdIsTakenOnlyWhenAllowInsecureQueryStringsIsOne()
        {
            var refused = new FormRequest("SessionId=fromquery", string.Empty);
            new ValvoVexApiLinkHandler().ProcessRequest(refused.Context);
            Assert.True(string.IsNullOrEmpty(refused.Context.Response.Cookies["ASP.NET_SessionId"].Value));

            bool created = Registry.LocalMachine.OpenSubKey(SilRoot) == null;
            using (var key = Registry.LocalMachine.CreateSubKey(SilRoot))
            {
                key.SetValue("AllowInsecureQueryStrings", "1");
            }
            try
            {
                var allowed = new FormRequest("SessionId=fromquery", string.Empty);
                new ValvoVexApiLinkHandler().ProcessRequest(allowed.Context);
                Assert.Equal("fromquery", allowed.Context.Response.Cookies["ASP.NET_SessionId"].Value);
                Assert.Equal("/human.aspx", allowed.Context.Response.RedirectLocation);
            }
            finally
            {
                using (var key = Registry.LocalMachine.OpenSubKey(SilRoot, true))
                {
                    key.DeleteValue("AllowInsecureQueryStrings", false);
                }
                if (created)
                {
                    Registry.LocalMachine.DeleteSubKeyTree(SilRoot, false);
                }
            }
        }

        /// <summary>
        /// A POST of apilink.aspx with a url-encoded form.
        /// </summary>
        private sealed class FormRequest : SimpleWorkerRequest
        {
            private readonly byte[] _body;

            public FormRequest(string query, string form)
                : base("/", Path.GetTempPath(), "apilink.aspx", query, new StringWriter())
            {
                _body = Encoding.UTF8.GetBytes(form);
                Context = new HttpContext(this);
            }

            public HttpContext Context { get; }

            public override string GetHttpVerbName() => "POST";

            public override string GetKnownRequestHeader(int index)
            {
                switch (index)
                {
                    case HeaderContentType:
                        return "application/x-www-form-urlencoded";
                    case HeaderContentLength:
                        return _body.Length.ToString();
                    default:
                        return base.GetKnownRequestHeader(index);
                }
            }

            public override byte[] GetPreloadedEntityBody() => _body;

            public override bool IsEntireEntityBodyIsPreloaded() => true;
        }
    }
}
