/*
 * Holds one host's LDAP authentication settings: the server type, the primary and backup server
 * paths with their admin login and password, and the directory fields used for user login, search,
 * full name and email. Load reads the ServerType attribute and then walks all nested elements in
 * one flat loop, sending each Admin element to the primary or backup server depending on whether a
 * BackupServer start tag has already been read. ValidateSettings in phase One requires the primary
 * path and the five user fields, and converts the server type between its string and enum forms,
 * in the direction set by the mode. Save writes the nested layout that Load reads.
 */
using System;
using System.Xml;
using Priveren.Common.Util;
using Util = Priveren.Common.Util;

namespace Priveren.ServerPackage
{
	/// <summary>
	/// Summary description for LDAPAuthentication.
	/// </summary>
	public class LDAPAuthentication:PackageNode
	{
        /// <summary>
        /// Defaults to OpenLDAP. In non-server validation it is overwritten from m_ServerType, and
        /// in server mode it is the source that m_ServerType is derived from.
        /// </summary>
        LDAPServerType m_stype = LDAPServerType.OpenLDAP;
        /// <summary>
        /// Raw attribute text; only the exact string "ActiveDirectory" is recognized, and a null
        /// value makes Save omit the attribute.
        /// </summary>
        string m_ServerType;
        string m_PrimaryServerPath;
        string m_PrimaryServerLogin;
        string m_PrimaryServerPassword;
        string m_SecondaryServerPath;
        string m_SecondaryServerLogin;
        string m_SecondaryServerPassword;
        string m_UserLoginTemplate;
        string m_UserSearchString;
        string m_UserLoginField;
        string m_UserFullNameField;
        string m_UserEmailField;

        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public LDAPServerType ServerType 
        {
            get { return m_stype; }
            set { m_stype = value; }
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public string PrimaryServerPath
        {
            get {return m_PrimaryServerPath;}
            set {m_PrimaryServerPath=value;}
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public string PrimaryServerLogin
        {
            get {return m_PrimaryServerLogin;}
            set {m_PrimaryServerLogin=value;}
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public string PrimaryServerPassword
        {
            get {return m_PrimaryServerPassword;}
            set {m_PrimaryServerPassword=value;}
        }

        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public string SecondaryServerPath
        {
            get {return m_SecondaryServerPath;}
            set {m_SecondaryServerPath=value;}
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public string SecondaryServerLogin
        {
            get {return m_SecondaryServerLogin;}
            set {m_SecondaryServerLogin=value;}
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public string SecondaryServerPassword
        {
            get {return m_SecondaryServerPassword;}
            set {m_SecondaryServerPassword=value;}
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public string UserLoginTemplate
        {
            get {return m_UserLoginTemplate;}
            set {m_UserLoginTemplate=value;}
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public string UserSearchString
        {
            get {return m_UserSearchString;}
            set {m_UserSearchString=value;}
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public string UserLoginField
        {
            get {return m_UserLoginField;}
            set {m_UserLoginField=value;}
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public string UserFullNameField
        {
            get {return m_UserFullNameField;}
            set {m_UserFullNameField=value;}
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public string UserEmailField
        {
            get {return m_UserEmailField;}
            set {m_UserEmailField=value;}
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public LDAPAuthentication (ServerSummary summ):base(summ)
        {
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        /// <param name="reader"></param>
        //--------------------------------------------------------------------
        public override void Load(XmlTextReader reader)
        {
            // Read before the attribute loop, because positioning on an attribute makes
            // IsEmptyElement report false.
            bool emptyElt = reader.IsEmptyElement;

            // get attributes
            for (bool more=reader.MoveToFirstAttribute(); more; more=reader.MoveToNextAttribute())
            {
                // ServerType is the only attribute allowed on the outer element.
                if(reader.Name == "ServerType")
                    m_ServerType = reader.Value;
                else
                    throw new Util.SimpleException("Invalid attribute for ldap authentication: {0}", reader.Name);
            }
            // Admin credentials go to the primary server until a BackupServer start tag has been
            // read. For example, in
            // <PrimaryServer><Admin/></PrimaryServer><BackupServer><Admin/></BackupServer>, the
            // first Admin fills the primary login and the second fills the secondary.
            bool primary = true;
            // if it is not an empty element
            if(!emptyElt)
            {
                // loop thru the reader
                while (reader.Read())
                {
                    switch (reader.NodeType)
                    {
                        case XmlNodeType.Element:
                            // Nested elements are not parsed recursively. The container's
                            // attributes are read on its start tag, and its children arrive in
                            // later passes of this same loop. UserHandling is taken as a plain
                            // container, with no attributes read from it.
                            if(reader.Name == "PrimaryServer")
                            {
                                // get attributes
                                for (bool more=reader.MoveToFirstAttribute(); more; more=reader.MoveToNextAttribute())
                                {
                                    if(reader.Name == "Path")
                                        m_PrimaryServerPath = reader.Value;
                                    else
                                        throw new Util.SimpleException("Invalid attribute for ldap authentication: {0}", reader.Name);
                                }
                            }
                            else if(reader.Name == "BackupServer")
                            {
                                // Set before the attributes are read and never reset, so any later
                                // Admin element, wherever it sits, fills the secondary
                                // credentials.
                                primary = false;
                                // get attributes
                                for (bool more=reader.MoveToFirstAttribute(); more; more=reader.MoveToNextAttribute())
                                {
                                    if(reader.Name == "Path")
                                        m_SecondaryServerPath = reader.Value;
                                    else
                                        throw new Util.SimpleException("Invalid attribute for ldap authentication: {0}", reader.Name);
                                }
                            }
                            else if(reader.Name == "Admin")
                            {
                                // get attributes
                                for (bool more=reader.MoveToFirstAttribute(); more; more=reader.MoveToNextAttribute())
                                {
                                    // Only Login and Password are accepted on Admin; they are
                                    // stored into the primary or secondary fields according to the
                                    // flag.
                                    if(primary)
                                    {
                                        if(reader.Name == "Login")
                                            m_PrimaryServerLogin = reader.Value;
                                        else if(reader.Name == "Password")
                                            m_PrimaryServerPassword = reader.Value;
                                        else
                                            throw new Util.SimpleException("Invalid attribute for ldap authentication: {0}", reader.Name);
                                   }
                                    else
                                    {
                                        if(reader.Name == "Login")
                                            m_SecondaryServerLogin = reader.Value;
                                        else if(reader.Name == "Password")
                                            m_SecondaryServerPassword = reader.Value;
                                        else
                                            throw new Util.SimpleException("Invalid attribute for ldap authentication: {0}", reader.Name);
                                    }
                                }
                            }
                            else if(reader.Name == "UserHandling")
                            {
                            }
                            else if(reader.Name == "UserLoginTemplate")
                            {
                                // get attributes
                                for (bool more=reader.MoveToFirstAttribute(); more; more=reader.MoveToNextAttribute())
                                {
                                    // The five user-handling elements each carry their setting in
                                    // a single Value attribute.
                                    if(reader.Name == "Value")
                                        m_UserLoginTemplate = reader.Value;
                                    else
                                        throw new Util.SimpleException("Invalid attribute for ldap authentication: {0}", reader.Name);
                                }
                            }
                            else if(reader.Name == "SearchString")
                            {
                                // get attributes
                                for (bool more=reader.MoveToFirstAttribute(); more; more=reader.MoveToNextAttribute())
                                {
                                    if(reader.Name == "Value")
                                        m_UserSearchString = reader.Value;
                                    else
                                        throw new Util.SimpleException("Invalid attribute for ldap authentication: {0}", reader.Name);
                                }
                            }
                            else if(reader.Name == "LoginField")
                            {
                                // get attributes
                                for (bool more=reader.MoveToFirstAttribute(); more; more=reader.MoveToNextAttribute())
                                {
                                    if(reader.Name == "Value")
                                        m_UserLoginField = reader.Value;
                                    else
                                        throw new Util.SimpleException("Invalid attribute for ldap authentication: {0}", reader.Name);
                                }
                            }
                            else if(reader.Name == "FullNameField")
                            {
                                // get attributes
                                for (bool more=reader.MoveToFirstAttribute(); more; more=reader.MoveToNextAttribute())
                                {
                                    if(reader.Name == "Value")
                                        m_UserFullNameField = reader.Value;
                                    else
                                        throw new Util.SimpleException("Invalid attribute for ldap authentication: {0}", reader.Name);
                                }
                            }
                            else if(reader.Name == "EmailField")
                            {
                                // get attributes
                                for (bool more=reader.MoveToFirstAttribute(); more; more=reader.MoveToNextAttribute())
                                {
                                    if(reader.Name == "Value")
                                        m_UserEmailField = reader.Value;
                                    else
                                        throw new Util.SimpleException("Invalid attribute for ldap authentication: {0}", reader.Name);
                                }
                            }
                            else
                            {
                                // An unexpected element aborts the load. The user-handling
                                // elements are accepted whether or not they sit inside
                                // UserHandling.
                                throw new Util.SimpleException("Invalid element: {0}", reader.Name);
                            }
                            break;
                        // End tags of the known inner elements are skipped; the continue resumes
                        // the while loop, not the switch.
                        case XmlNodeType.EndElement:
                            if(reader.Name == "PrimaryServer"
                                || reader.Name == "BackupServer"
                                || reader.Name == "Admin"
                                || reader.Name == "UserLoginTemplate"
                                || reader.Name == "SearchString"
                                || reader.Name == "LoginField"
                                || reader.Name == "FullNameField"
                                || reader.Name == "EmailField"
                                || reader.Name == "UserHandling")
                                continue;
                            // Only the closing LDAPAuthentication tag ends the load; the reader
                            // stays on it for the caller's loop.
                            if(reader.Name == "LDAPAuthentication")
                                return;
                            throw new Util.SimpleException("Invalid element end: {0}", reader.Name);
                    }
                }
            }
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        /// <param name="vcontext"></param>
        //--------------------------------------------------------------------
        public override void ValidateSettings(ValidateContext vcontext)
        {
            if (vcontext.Phase == ValidatePhase.One)
            {
                // Each missing required value is logged and rejects the node. Checking goes on, so
                // every missing value gets reported. The backup server and both admin credentials
                // are optional and are not checked here.
                if (m_PrimaryServerPath == null || m_PrimaryServerPath.Length == 0)
                {
                    vcontext.Logger.Log ("REJECTED: Missing Primary Server Path for LDAP authentication");
                    Rejected = true;
                }
                if (m_UserLoginTemplate == null || m_UserLoginTemplate.Length == 0)
                {
                    vcontext.Logger.Log ("REJECTED: Missing User Login Template String for LDAP authentication");
                    Rejected = true;
                }
                if (m_UserSearchString == null || m_UserSearchString.Length == 0)
                {
                    vcontext.Logger.Log ("REJECTED: Missing User Search String for LDAP authentication");
                    Rejected = true;
                }
                if (m_UserLoginField == null || m_UserLoginField.Length == 0)
                {
                    vcontext.Logger.Log ("REJECTED: Missing User Login Field for LDAP authentication");
                    Rejected = true;
                }
                if (m_UserFullNameField == null || m_UserFullNameField.Length == 0)
                {
                    vcontext.Logger.Log ("REJECTED: Missing User Full Name Field for LDAP authentication");
                    Rejected = true;
                }
                if (m_UserEmailField == null || m_UserEmailField.Length == 0)
                {
                    vcontext.Logger.Log ("REJECTED: Missing User Email Field for LDAP authentication");
                    Rejected = true;
                }
                // Server mode turns the enum into the string Save writes. OpenLDAP becomes null,
                // so Save writes no ServerType attribute for it.
                if (vcontext.Mode == ValidateMode.Server)
                {
                    if (m_stype == LDAPServerType.ActiveDirectory)
                        m_ServerType = "ActiveDirectory";
                    else
                        m_ServerType = null;

                }
                else
                {
                    // Outside server mode the string drives the enum; null or any value other than
                    // exactly "ActiveDirectory" gives OpenLDAP.
                    if (m_ServerType == "ActiveDirectory")
                        m_stype = LDAPServerType.ActiveDirectory;
                    else
                        m_stype = LDAPServerType.OpenLDAP;
                }
            }
            if (vcontext.Phase == ValidatePhase.Two)
            {
                // Phase Two only marks the node validated; all field checks happen in phase One.
                Validated = true;
            }
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        /// <param name="writer"></param>
        //--------------------------------------------------------------------
        public override void Save(XmlTextWriter writer)
        {
            writer.WriteStartElement ("LDAPAuthentication");
            if (m_ServerType != null)
                writer.WriteAttributeString ("ServerType", m_ServerType);

            // The primary server and its Admin element are always written, whatever the
            // credentials hold.
            writer.WriteStartElement ("PrimaryServer");
            writer.WriteAttributeString ("Path", m_PrimaryServerPath);
            writer.WriteStartElement ("Admin");
            writer.WriteAttributeString ("Login", m_PrimaryServerLogin);
            writer.WriteAttributeString ("Password", m_PrimaryServerPassword);
            writer.WriteEndElement();
            writer.WriteEndElement ();

            // The backup block is written only when a backup path exists, and its Admin element
            // only when a backup login exists; the password always goes with the login.
            if (m_SecondaryServerPath != null)
            {
                writer.WriteStartElement ("BackupServer");
                writer.WriteAttributeString ("Path", m_SecondaryServerPath);
                if (m_SecondaryServerLogin != null)
                {
                    writer.WriteStartElement ("Admin");
                    writer.WriteAttributeString ("Login", m_SecondaryServerLogin);
                    writer.WriteAttributeString ("Password", m_SecondaryServerPassword);
                    writer.WriteEndElement();
                }
                writer.WriteEndElement ();
            }

            // UserHandling wraps the five user fields on output, though Load also accepts them
            // without this wrapper.
            writer.WriteStartElement ("UserHandling");
                writer.WriteStartElement ("UserLoginTemplate");
                    writer.WriteAttributeString ("Value", m_UserLoginTemplate);
            writer.WriteEndElement ();
                writer.WriteStartElement ("SearchString");
                writer.WriteAttributeString ("Value", m_UserSearchString);
            writer.WriteEndElement ();
                writer.WriteStartElement ("LoginField");
                writer.WriteAttributeString ("Value", m_UserLoginField);
            writer.WriteEndElement ();
                writer.WriteStartElement ("FullNameField");
                    writer.WriteAttributeString ("Value", m_UserFullNameField);
            writer.WriteEndElement ();
                writer.WriteStartElement ("EmailField");
                    writer.WriteAttributeString ("Value", m_UserEmailField);
            writer.WriteEndElement ();
            writer.WriteEndElement ();
            
            writer.WriteEndElement ();
        }        
	}

    /// <summary>
    /// The extra names are aliases sharing the same values, so they compare equal to the main
    /// members. For example, setting ServerType to Novell_eDirectory is the same as OpenLDAP, and
    /// server-mode validation then leaves ServerType unwritten.
    /// </summary>
    public enum LDAPServerType
    {
        ActiveDirectory = 0,
        OpenLDAP = 1,
        Microsoft_ActiveDirectory = ActiveDirectory,
        Novell_eDirectory = OpenLDAP
    }
}
