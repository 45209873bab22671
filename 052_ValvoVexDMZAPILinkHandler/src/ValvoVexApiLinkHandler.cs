namespace ValvoVex.DMZ.APILinkHandler
{
    using System;
    using System.Web;
    using System.Web.SessionState;
    using System.Collections.Specialized;
    using ValvoVex.DMZ.Core;

    /// <summary>
    /// ValvoVex API Link Handler : Implements the IHttpHandler interface to process a Rest API Authkey
    /// for a browser before redirecting to the LiteWeb web interface.
    /// </summary> 
    public class ValvoVexApiLinkHandler : IHttpHandler
    {
        /// <summary>
        /// Use the AllowInsecureQueryStrings registry value to determine if the 
        /// query string should be examined for a SessionId
        /// </summary>
        private static bool GetAllowInsecureQueryStrings()
        {
            return (RegUtility.GetSILRegValueDef("AllowInsecureQueryStrings", "0").Equals("1"));
        }

        public bool IsReusable
        {
            get { return true; }
        }

        /// <summary>
        /// ProcessRequest
        /// </summary>
        public void ProcessRequest(HttpContext context)
        {
            HttpRequest localRequest = context.Request;
            HttpResponse localResponse = context.Response;
            string strSession = localRequest.Form["SessionId"];

            if (String.IsNullOrEmpty(strSession))
            {
                if (GetAllowInsecureQueryStrings())
                {
                    strSession = localRequest["SessionId"];
                }
            }
            string strRedirect = "human.aspx";

            NameValueCollection queryStringCollection = new NameValueCollection(localRequest.QueryString);

            /* remove the SessionId parameter used for authentication with LiteWeb */
            queryStringCollection.Remove("SessionId");

            for (int i=0; i<queryStringCollection.Count; i++)
            {
                if (i == 0)
                {
                    strRedirect += "?";
                }
                else
                {
                    strRedirect += "&";
                }
                strRedirect += HttpUtility.UrlEncode(queryStringCollection.Keys[i]) + "=" + HttpUtility.UrlEncode(queryStringCollection[i]);
            }

            localResponse.Cookies["ASP.NET_SessionId"].Value = strSession;
            localResponse.Redirect(strRedirect);
        }
    }
}
