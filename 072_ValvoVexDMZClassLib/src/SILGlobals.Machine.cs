using System;
using System.IO;
using System.Xml;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>The request variables of the machine interface (machine.aspx).</summary>
    public partial class SILGlobals
    {
        private static readonly string[] ArgumentNames =
        {
            "Arg01", "Arg02", "Arg03", "Arg04", "Arg05", "Arg06", "Arg07", "Arg08", "Arg09", "Arg10", "Arg11", "Arg12", "Arg13", "Arg14"
        };

        private readonly string[] m_args = new string[14];
        private readonly string[] m_opts = new string[19];
        private string m_requestOrgID = string.Empty;
        private string m_langCode = string.Empty;

        public string Arg01 { get => A(0); set => m_args[0] = value; }
        public string Arg02 { get => A(1); set => m_args[1] = value; }
        public string Arg03 { get => A(2); set => m_args[2] = value; }
        public string Arg04 { get => A(3); set => m_args[3] = value; }
        public string Arg05 { get => A(4); set => m_args[4] = value; }
        public string Arg06 { get => A(5); set => m_args[5] = value; }
        public string Arg07 { get => A(6); set => m_args[6] = value; }
        public string Arg08 { get => A(7); set => m_args[7] = value; }
        public string Arg09 { get => A(8); set => m_args[8] = value; }
        public string Arg10 { get => A(9); set => m_args[9] = value; }
        public string Arg11 { get => A(10); set => m_args[10] = value; }
        public string Arg12 { get => A(11); set => m_args[11] = value; }
        public string Arg13 { get => A(12); set => m_args[12] = value; }
        public string Arg14 { get => A(13); set => m_args[13] = value; }

        public string Opt01 => O(0);
        public string Opt02 => O(1);
        public string Opt03 => O(2);
        public string Opt04 { get => O(3); set => m_opts[3] = value; }
        public string Opt05 { get => O(4); set => m_opts[4] = value; }
        public string Opt06 => O(5);
        public string Opt07 { get => O(6); set => m_opts[6] = value; }
        public string Opt08 => O(7);

        /// <summary>Whether refused sign-ons of insecure FTP are recorded ("1", registry LogInsecureFTPFailedSignons).</summary>
        public string LogInsecureFTPFailedSignons => Core.RegUtility.GetSILRegValueDef("LogInsecureFTPFailedSignons", "0");

        /// <summary>The transaction the caller asks for (signon, folderlist ...).</summary>
        public string Transaction { get; set; } = string.Empty;

        public string LoginName { get; set; } = string.Empty;

        public string Password { get; set; } = string.Empty;

        /// <summary>The agent name the licence is checked against.</summary>
        public string LicAgentBrand => AgentBrand;

        /// <summary>Password change code (pxc) that signs on once to change a password.</summary>
        public string PasswordChangeCode { get; set; } = string.Empty;

        /// <summary>The client address the caller names itself (a front end passing its client's on).</summary>
        public string IPAddressExplicitFromUser { get; set; } = string.Empty;

        public string Challenge { get; set; } = string.Empty;

        /// <summary>Which interface the caller is: the web interface, the file transfer servers or the registration wizard.</summary>
        public SILSessionStub.DMZ_Interfaces InterfaceType { get; set; } = SILSessionStub.DMZ_Interfaces.eWeb;

        /// <summary>Whether error pages show system details (registry ShowSystemErrorMessages).</summary>
        public string ShowSystemErrorMessages => Core.RegUtility.GetSILRegValueDef("ShowSystemErrorMessages", "0");

        private string A(int i) => m_args[i] ?? string.Empty;

        private string O(int i) => m_opts[i] ?? string.Empty;

        /// <summary>
        /// Reads the machine request: an XML body &lt;silockrequest&gt; with transaction, username,
        /// password, agentbrand, agentversion, arg01..arg14, opt01.., orgid, pxc and language; or,
        /// without a body, the same names as form or query values.
        /// </summary>
        public void GetIncomingMachineVariables()
        {
            Transaction = string.Empty;
            XmlElement root = null;
            if (MyRequest != null && MyRequest.ContentLength > 0 && (MyRequest.ContentType ?? string.Empty).Contains("xml"))
            {
                MyRequest.InputStream.Position = 0;
                string body = new StreamReader(MyRequest.InputStream, MyRequest.ContentEncoding).ReadToEnd();
                try
                {
                    root = Core.Xml.GetSafeNonValidatingXmlDocumentFromString(body).DocumentElement;
                }
                catch (XmlException ex)
                {
                    objDebug.Log(30, "GetIncomingMachineVariables: request body is no XML: " + ex.Message);
                }
            }
            Func<string, string> get = name =>
            {
                if (root != null)
                {
                    foreach (XmlNode n in root.ChildNodes)
                        if (n.NodeType == XmlNodeType.Element && string.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase))
                            return n.InnerText;
                    return string.Empty;
                }
                return MyRequest?[name] ?? string.Empty;
            };
            Transaction = get("transaction");
            LoginName = get("username");
            Password = get("password");
            AgentBrand = get("agentbrand");
            AgentVersion = get("agentversion");
            for (int i = 0; i < m_args.Length; i++)
                m_args[i] = get("arg" + (i + 1).ToString("00"));
            for (int i = 0; i < m_opts.Length; i++)
                m_opts[i] = get("opt" + (i + 1).ToString("00"));
            m_requestOrgID = get("orgid");
            PasswordChangeCode = get("pxc");
            m_langCode = get("language");
            IPAddressExplicitFromUser = get("clientip");
            InterfaceType = InterfaceOfAgent(AgentBrand);
        }

        private static SILSessionStub.DMZ_Interfaces InterfaceOfAgent(string brand)
        {
            switch (brand ?? string.Empty)
            {
                case "ValvoVex DMZ FTP":
                case "ValvoVex DMZ SSH FTP":
                case "ValvoVex DMZ SSH":
                case "ValvoVex Transfer FTP":
                case "ValvoVex Transfer SSH":
                    return SILSessionStub.DMZ_Interfaces.eFileTransferClient;
                case "ValvoVex Wizard Win":
                case "ValvoVex Wizard Java":
                    return SILSessionStub.DMZ_Interfaces.eRegWiz;
                default:
                    return SILSessionStub.DMZ_Interfaces.eWeb;
            }
        }

        /// <summary>The language the caller asks for, or empty.</summary>
        public string GetLangCode() => m_langCode;

        /// <summary>Keeps the transaction, login name, organization and arguments in the session for the page the request is redirected to.</summary>
        public void SaveArgumentsToSessionForRedirect()
        {
            objSession.SetValue("SavedTransaction", Transaction);
            objSession.SetValue("SavedLoginName", LoginName);
            objSession.SetValue("SavedOrgID", OrgID);
            objSession.SetValue("SavedFromCertToUser", FromCertToUser);
            for (int i = 0; i < m_args.Length; i++)
                objSession.SetValue("Saved" + ArgumentNames[i], A(i));
        }

        /// <summary>Takes back the arguments a redirected request left in the session (once).</summary>
        public void LoadArgumentsFromSessionIfNeeded()
        {
            if (objSession == null || objSession.GetValue("SavedTransaction") == string.Empty)
                return;
            Transaction = objSession.GetValue("SavedTransaction");
            objSession.RemoveValue("SavedTransaction");
            string Saved(string name, string current)
            {
                string value = objSession.GetValue(name);
                objSession.RemoveValue(name);
                return value == string.Empty ? current : value;
            }
            LoginName = Saved("SavedLoginName", LoginName);
            m_requestOrgID = Saved("SavedOrgID", m_requestOrgID);
            FromCertToUser = Saved("SavedFromCertToUser", FromCertToUser);
            for (int i = 0; i < m_args.Length; i++)
            {
                m_args[i] = objSession.GetValue("Saved" + ArgumentNames[i]);
                objSession.RemoveValue("Saved" + ArgumentNames[i]);
            }
        }
    }

    /// <summary>Session kinds of the server.</summary>
    public static class SILSessionStub
    {
        public enum DMZ_Interfaces
        {
            eWeb = 1,
            eFileTransferClient = 3,
            eRegWiz = 4
        }
    }
}
