using System;
using System.Web;
using System.Web.SessionState;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Session;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>The web side of the globals: the request, response, session and application of the page.</summary>
    public partial class SILGlobals
    {
        public HttpRequest MyRequest { get; private set; }
        public HttpResponse MyResponse { get; private set; }
        public HttpApplicationState MyApplication { get; private set; }

        /// <summary>The session values of the caller (null outside a web request).</summary>
        public ISession objSession { get; set; }

        /// <summary>Organization (institution) ID of the request, as text (a field: callers pass it by reference).</summary>
        public string OrgID = string.Empty;

        /// <summary>Name of the page for the log ("Machine:", "Human:" ...).</summary>
        public string AspName { get; set; } = string.Empty;

        /// <summary>The globals of a page: request, response, session and application state.</summary>
        public void InitGlobals(HttpRequest request, HttpResponse response, HttpSessionState session, HttpApplicationState application)
        {
            InitGlobals((ILogger)null);
            MyRequest = request;
            MyResponse = response;
            MyApplication = application;
            objSession = new SILSession(session);
            objUser.ComputeIpAddress();
        }

        /// <summary>The globals of a handler, whose session comes wrapped.</summary>
        public void InitGlobals(HttpRequest request, HttpResponse response, SILHttpSessionWrapper session, HttpApplicationState application)
        {
            InitGlobals(request, response, session?.Session, application);
        }

        /// <summary>
        /// Sets OrgID: the organization kept in the session (MyInstID) when there is one, else the
        /// numeric organization the request names (Arg05 or the query value OrgID), else the
        /// default organization of the database.
        /// </summary>
        public void GetOrgID()
        {
            string id = objSession?.GetValue("MyInstID") ?? string.Empty;
            if (id == string.Empty)
                id = IsOrgNumber(m_requestOrgID) ? m_requestOrgID : IsOrgNumber(Arg05) ? Arg05 : string.Empty;
            if (id == string.Empty && MyRequest != null && IsOrgNumber(MyRequest.QueryString["OrgID"]))
                id = MyRequest.QueryString["OrgID"];
            if (id == string.Empty)
                id = ReadOrgID("SELECT ID FROM institutions WHERE DefaultInst=1", null);
            OrgID = id;
        }

        /// <summary>Sets OrgID from an organization's short name (or its number).</summary>
        public void GetOrgID(string orgName)
        {
            if (string.IsNullOrEmpty(orgName))
            {
                GetOrgID();
                return;
            }
            if (IsOrgNumber(orgName))
            {
                OrgID = orgName;
                return;
            }
            OrgID = ReadOrgID("SELECT ID FROM institutions WHERE ShortName=@name",
                new System.Collections.Generic.Dictionary<string, object> { { "@name", orgName ?? string.Empty } });
        }

        private string ReadOrgID(string sql, System.Collections.Generic.Dictionary<string, object> parameters)
        {
            if (objWrap?.Connection == null)
                return string.Empty;
            var ds = objWrap.Connection.DoRead_DS(sql, parameters, out string reason);
            if (!string.IsNullOrEmpty(reason) || ds == null || ds.Tables.Count == 0 || ds.Tables[0].Rows.Count == 0)
                return string.Empty;
            return SILDBWrap.MakeNonNull(ds.Tables[0].Rows[0][0]);
        }

        private static bool IsOrgNumber(string value)
        {
            return !string.IsNullOrEmpty(value) && long.TryParse(value, out long id) && id >= 0 && id < 10000;
        }
    }

    /// <summary>
    /// Session values of the caller, kept in the ASP.NET session state of the request (InProc on
    /// this host). Values are text; a missing value reads as empty.
    /// </summary>
    public class SILSession : ISession
    {
        private readonly HttpSessionState m_session;

        public SILSession(HttpSessionState session)
        {
            m_session = session;
        }

        public string SessionId => m_session?.SessionID ?? string.Empty;

        public int ItemCount => m_session?.Count ?? 0;

        /// <summary>A user other than Anonymous is signed on in the session.</summary>
        public bool IsAuthenticated
        {
            get
            {
                string user = GetValue("MyUsername");
                return user != string.Empty && user != "Anonymous";
            }
        }

        /// <summary>ASP.NET ends expired sessions itself; one that is gone (or none) counts as expired.</summary>
        public bool IsExpired => m_session == null;

        public int SessionTimeout => m_session?.Timeout ?? 0;

        public string GetValue(string name)
        {
            return m_session?[name]?.ToString() ?? string.Empty;
        }

        public object GetObject(string name)
        {
            return m_session?[name];
        }

        public void SetValue(string name, object value)
        {
            if (m_session != null)
                m_session[name] = value ?? string.Empty;
        }

        public void RemoveValue(string name)
        {
            m_session?.Remove(name);
        }

        public void Clear()
        {
            m_session?.Clear();
        }

        public void Abandon()
        {
            m_session?.Abandon();
        }
    }
}
