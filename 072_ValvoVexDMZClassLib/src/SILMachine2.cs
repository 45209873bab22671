using System.Web;
using System.Web.SessionState;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// machine2.aspx: the second address of the machine interface. The configuration tool (045) makes
    /// URLMachine2 from URLMachine by putting machine2.aspx in place of machine.aspx, so a request here is
    /// answered by machine.aspx beside it, with the same query, form and body.
    /// </summary>
    public class SILMachine2
    {
        public void Machine2Main(HttpRequest request, HttpResponse response, HttpSessionState session, HttpApplicationState application)
        {
            HttpContext.Current.Server.Transfer(VirtualPathUtility.Combine(request.FilePath, "machine.aspx") + request.Url.Query, true);
        }
    }
}
