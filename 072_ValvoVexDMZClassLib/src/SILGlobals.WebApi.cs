using System;
using System.Security.Cryptography;
using System.Web;
using ValvoVex.DMZ.Application.Contracts.IoC;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Session;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>The REST API side of the globals (067): its request objects, agent and multi-factor values.</summary>
    public partial class SILGlobals
    {
        private string m_nonce;

        /// <summary>The REST API's container, kept for code it does not build (its Startup stores it).</summary>
        public static IIocContainer IocContainer { get; set; }

        public HttpRequestBase MyRequestBase { get; private set; }
        public HttpResponseBase MyResponseBase { get; private set; }
        public HttpApplicationStateBase MyApplicationBase { get; private set; }

        /// <summary>Kind of the request for the log (30: REST API).</summary>
        public int RequestType { get; set; }

        /// <summary>Operating system the caller's agent names (osbrand).</summary>
        public string OSBrand { get; set; } = string.Empty;

        /// <summary>The multi-factor code the caller sent with its sign-on.</summary>
        public string MFACode { get; set; } = string.Empty;

        /// <summary>A random value of these globals (32 hex digits), made on first use.</summary>
        public string Nonce
        {
            get
            {
                if (m_nonce == null)
                {
                    var bytes = new byte[16];
                    using (var random = RandomNumberGenerator.Create())
                        random.GetBytes(bytes);
                    m_nonce = BitConverter.ToString(bytes).Replace("-", string.Empty);
                }
                return m_nonce;
            }
        }

        /// <summary>The globals of a program (no request), with the debug log of the product.</summary>
        public void InitGlobals()
        {
            InitGlobals((ILogger)null);
        }

        /// <summary>
        /// The globals of a REST API request: its request, response, session and application state
        /// (any of them may be null), logging through the given logger. The caller's address is the
        /// request's. Without a session the globals get an empty one (nobody signed on).
        /// </summary>
        public void InitGlobals(HttpRequestBase request, HttpResponseBase response, ISession session, HttpApplicationStateBase application, ILogger logger)
        {
            InitGlobals(logger);
            MyRequestBase = request;
            MyResponseBase = response;
            MyApplicationBase = application;
            objSession = session ?? new SILSession(null);
            if (request != null)
                objUser.IPAddress = request.UserHostAddress ?? string.Empty;
        }

        /// <summary>
        /// Agent name, version and operating system the caller names (form, query or X-siLock- header).
        /// The form of a multipart body (an upload) is not read: the action reads that body unbuffered.
        /// </summary>
        public void GetIncomingAgentInfo()
        {
            AgentBrand = AgentValue("agentbrand", "X-siLock-AgentBrand");
            AgentVersion = AgentValue("agentversion", "X-siLock-AgentVersion");
            OSBrand = AgentValue("osbrand", "X-siLock-OSBrand");
        }

        /// <summary>
        /// Keeps the arguments of a sign-on paused at the multi-factor step in the session, for the
        /// request that completes it (LoadArgumentsFromSessionIfNeeded takes them back). Without
        /// overwrite, arguments already kept stay.
        /// </summary>
        public void SaveArgumentsToSessionForMFA(bool overwrite = true)
        {
            if (objSession == null)
                return;
            if (!overwrite && objSession.GetValue("SavedTransaction") != string.Empty)
                return;
            SaveArgumentsToSessionForRedirect();
        }

        private string AgentValue(string name, string header)
        {
            if (MyRequestBase == null)
                return string.Empty;
            string form = (MyRequestBase.ContentType ?? string.Empty).StartsWith("multipart/", StringComparison.OrdinalIgnoreCase) ? null : MyRequestBase.Form[name];
            return form ?? MyRequestBase.QueryString[name] ?? MyRequestBase.Headers[header] ?? string.Empty;
        }
    }
}
