/*
 * Holds one server user, read from and written to package XML. Several attributes, such as groups,
 * role, status and expiry, are kept both as a raw string and as a typed value. Load and Save touch
 * only the strings, while the matching properties use only the typed values. ValidateSettings
 * bridges the two in phase one, turning typed values into strings in WFT mode and strings into
 * typed values otherwise. In phase two it checks the user's group IDs on the host and links the
 * default folder with its path string.
 */
#region Using Directives

using System;
using System.Xml;
using System.Globalization;
using System.Collections.Generic;

using Priveren.Common.Util;

#endregion

namespace Priveren.ServerPackage
{
    /// <summary>
    /// Other nodes find users on the host by ID, as TopFolder does for home folder owners in phase
    /// two.
    /// </summary>
    public class User : IdentityNode
    {
        private string m_ID = null;
        private string m_Login = null;
        private string m_FullName = null;
        private string m_Email = null;
        private string m_Password = null;
        /// <summary>
        /// m_oldpass and m_grps are the list forms of the comma-separated m_OldPasswords and
        /// m_Groups attribute strings.
        /// </summary>
        private List<string> m_oldpass = new List<string>();
        private string m_OldPasswords = null;
        private string m_PasswordFormat = null;
        /// <summary>
        /// No initializer, so this holds the enum's default value until phase one or the setter
        /// assigns it.
        /// </summary>
        private PasswordFormat m_PwdFmt;
        private string m_ChangePassword = null;
        private bool m_PwdChg = false;
        private List<string> m_grps = new List<string>();
        private string m_Groups = null;
        private string m_SSHFingerPrint = null;
        private string m_Status = null;
        /// <summary>
        /// m_Inactive mirrors Status, m_ExpOn mirrors ExpireOn, m_urole mirrors Role and m_chrt
        /// mirrors Chroot; each pair is synced only in phase one.
        /// </summary>
        private bool m_Inactive = false;
        private string m_ExpireOn = null;
        private DateTime? m_ExpOn = null;
        private string m_Role = null;
        private UserRole m_urole = UserRole.User;
        private bool m_chrt = false;
        private string m_Chroot = null;
        /// <summary>
        /// m_deffolder is the linked folder object and m_DefaultFolder its path string, such as
        /// "Home:11:/a"; phase two turns one into the other.
        /// </summary>
        private Folder m_deffolder = null;
        private string m_Notes = null;
        private string m_DefaultFolder = null;

        public string ID 
        { 
            get
            {
                return m_ID;
            }

            set
            {
                m_ID = value;
            }
        }

        public string Login 
        { 
            get
            {
                return m_Login;
            }

            set
            {
                m_Login = value;
            }
        }

        public string FullName 
        { 
            get
            {
                return m_FullName;
            }

            set
            {
                m_FullName = value;
            }
        }

        public string Email 
        { 
            get
            {
                return m_Email;
            }

            set
            {
                m_Email = value;
            }
        }

        public string Password 
        { 
            get
            {
                return m_Password;
            }

            set
            {
                m_Password = value;
            }
        }

        /// <summary>
        /// The same list object is returned each time. Non-WFT phase one appends the split
        /// attribute to it.
        /// </summary>
        public List<string> OldPasswords
        {
            get
            {
                return m_oldpass; 
            }
        }

        public PasswordFormat PasswordFormat 
        { 
            get
            {
                return m_PwdFmt;
            }

            set
            {
                m_PwdFmt = value;
            }
        }

        public bool PasswordMustChange 
        { 
            get
            {
                return m_PwdChg;
            }

            set
            {
                m_PwdChg = value;
            }
        }

        /// <summary>
        /// The entries are group IDs, and each one must match a group on the host in phase two.
        /// </summary>
        public List<string> Groups
        {
            get
            {
                return m_grps;
            }
        }

        public string SSHFingerPrint 
        { 
            get
            {
                return m_SSHFingerPrint;
            }

            set
            {
                m_SSHFingerPrint = value;
            }
        }

        public bool Inactive
        { 
            get
            {
                return m_Inactive; 
            }

            set
            {
                m_Inactive = value;
            }
        }

        public DateTime? ExpireOn 
        { 
            get
            {
                return m_ExpOn; 
            }

            set
            {
                m_ExpOn = value;
            }
        }

        public UserRole UserRole 
        { 
            get
            {
                return m_urole;
            }

            set
            {
                m_urole = value;
            }
        }

        public bool Chroot 
        { 
            get
            {
                return m_chrt; 
            }

            set
            {
                m_chrt = value;
            }
        }

        /// <summary>
        /// May be any folder inside one of the host's top folders; its path string is only rebuilt
        /// in WFT phase two.
        /// </summary>
        public Folder DefaultFolder 
        { 
            get
            {
                return m_deffolder;
            }

            set
            {
                m_deffolder = value;
            }
        }

        public string Notes 
        { 
            get
            {
                return m_Notes;
            }

            set
            {
                m_Notes = value;
            }
        }

        public User(ServerSummary summ) : base(summ)
        {
        }

        /// <summary>
        /// Reads attributes only. A User element may not contain child elements, so any element
        /// inside it throws, and reading stops on the User end tag.
        /// </summary>
        public override void Load(XmlTextReader reader)
        {
            // Read before moving onto the attributes, since it describes the element node itself.
            bool bEmpty = reader.IsEmptyElement;

            for(bool b = reader.MoveToFirstAttribute(); b; b = reader.MoveToNextAttribute())
            {
                switch(reader.Name)
                {
                    case "ID":
                        m_ID = reader.Value;
                        break;

                    case "Login":
                        m_Login = reader.Value;
                        break;
                    
                    case "FullName":
                        m_FullName = reader.Value;
                        break;

                    case "Email":
                        m_Email = reader.Value;
                        break;

                    case "Password":
                        m_Password = reader.Value;
                        break;

                    case "PasswordFormat":
                        m_PasswordFormat = reader.Value;
                        break;

                    case "ChangePassword":
                        m_ChangePassword = reader.Value;
                        break;

                    case "OldPasswords":
                        m_OldPasswords = reader.Value;
                        break;

                    case "Groups":
                        m_Groups = reader.Value;
                        break;

                    case "SSHFingerPrint":
                        m_SSHFingerPrint = reader.Value;
                        break;

                    case "Status":
                        m_Status = reader.Value;
                        break;

                    case "ExpireOn":
                        m_ExpireOn = reader.Value;
                        break;

                    case "Role":
                        m_Role = reader.Value;
                        break;

                    case "Notes":
                        m_Notes = reader.Value;
                        break;

                    case "Chroot":
                        m_Chroot = reader.Value;
                        break;

                    case "DefaultFolder":
                        m_DefaultFolder = reader.Value;
                        break;

                    default:
                        throw new SimpleException("Invalid attribute for user: {0}", reader.Name);
                }
            }

            if(bEmpty != true)
            {
                while(reader.Read() == true)
                {
                    switch(reader.NodeType)
                    {
                        case XmlNodeType.Element:
                            throw new SimpleException("Invalid element: {0}", reader.Name);

                        case XmlNodeType.EndElement:
                            if(reader.Name == "User")
                            {
                                return;
                            }

                            throw new SimpleException("Invalid element end: {0}", reader.Name);
                    }
                }
            }
        }

        public override void ValidateSettings(ValidateContext vcontext)
        {
            if(vcontext.Phase == ValidatePhase.One)
            {
                // ID and Login are required in both modes; each missing one logs its own
                // rejection.
                if(m_ID == null || m_ID.Length == 0)
                {
                    vcontext.Logger.Log("REJECTED: Missing ID for user");
                    Rejected = true;
                }

                if(m_Login == null || m_Login.Length == 0)
                {
                    vcontext.Logger.Log("REJECTED: Missing login name for user");
                    Rejected = true;
                }

                if(vcontext.Mode == ValidateMode.WFT)
                {
                    // Empty strings become null, so Save omits FullName and Email rather than
                    // writing empty attributes.
                    if(m_FullName != null && m_FullName.Length == 0)
                    {
                        m_FullName = null;
                    }

                    if(m_Email != null && m_Email.Length == 0)
                    {
                        m_Email = null;
                    }

                    // Any other format value leaves the attribute out; on reload, a missing format
                    // falls back to the host's default.
                    if(m_PwdFmt == PasswordFormat.SHA512Salted)
                    {
                        m_PasswordFormat = "SHA512Salted";
                    }
                    else if(m_PwdFmt == PasswordFormat.SHA256)
                    {
                        m_PasswordFormat = "SHA256";
                    }
                    else if(m_PwdFmt == PasswordFormat.PlainText)
                    {
                        m_PasswordFormat = "Plain";
                    }
                    else
                    {
                        m_PasswordFormat = null;
                    }

                    // Flags are written as "True" or left out; the non-WFT branch reads only that
                    // exact string back as true.
                    if(m_PwdChg == true)
                    {
                        m_ChangePassword = "True";
                    }
                    else
                    {
                        m_ChangePassword = null;
                    }

                    // Lists are joined with commas, so groups "g1" and "g2" give "g1,g2", which
                    // the non-WFT branch splits back into two entries.
                    if(m_oldpass.Count > 0)
                    {
                        m_OldPasswords = string.Join(",", m_oldpass.ToArray());
                    }
                    else
                    {
                        m_OldPasswords = null;
                    }

                    if(m_grps.Count > 0)
                    {
                        m_Groups = string.Join(",", m_grps.ToArray());
                    }
                    else
                    {
                        m_Groups = null;
                    }

                    if(m_Inactive == true)
                    {
                        m_Status = "Inactive";
                    }
                    else
                    {
                        m_Status = null;
                    }

                    // When there is no expiry, m_ExpireOn is cleared, so Save leaves out the
                    // attribute.
                    if(m_ExpOn.HasValue == true)
                    {
                        // It's saved as UTC...

                        m_ExpireOn = m_ExpOn.GetValueOrDefault().ToUniversalTime().ToString("s");
                    }
                    else
                    {
                        m_ExpireOn = null;
                    }

                    // An ordinary user has no Role attribute; only admin and temporary roles are
                    // written.
                    if(m_urole == UserRole.Admin)
                    {
                        m_Role = "HostAdmin";
                    }
                    else if(m_urole == UserRole.Temporary)
                    {
                        m_Role = "TempUser";
                    }
                    else
                    {
                        m_Role = null;
                    }

                    if(m_chrt == true)
                    {
                        m_Chroot = "True";
                    }
                    else
                    {
                        m_Chroot = null;
                    }
                }
                else
                {
                    // FullName falls back to Login when missing or empty, so Login "u1" with no
                    // FullName gives FullName "u1".
                    if(m_FullName == null || m_FullName.Length == 0)
                    {
                        m_FullName = m_Login;
                    }

                    // An unknown or missing format string takes the host's PasswordFormat.
                    if(m_PasswordFormat == "SHA512Salted")
                    {
                        m_PwdFmt = PasswordFormat.SHA512Salted;
                    }
                    else if(m_PasswordFormat == "SHA256")
                    {
                        m_PwdFmt = PasswordFormat.SHA256;
                    }
                    else if(m_PasswordFormat == "Plain")
                    {
                        m_PwdFmt = PasswordFormat.PlainText;
                    }
                    else
                    {
                        m_PwdFmt = vcontext.Host.PasswordFormat;
                    }

                    // Only the exact string "True" sets the flag, so "true" or "1" read as false;
                    // Chroot is read the same way.
                    if(m_ChangePassword == "True")
                    {
                        m_PwdChg = true;
                    }
                    else
                    {
                        m_PwdChg = false;
                    }

                    // The split entries are appended to whatever the lists already hold. An
                    // attribute of "" gives one empty entry, which for groups phase two then looks
                    // up as an ID.
                    if(m_OldPasswords != null)
                    {
                        m_oldpass.AddRange(m_OldPasswords.Split(','));
                    }

                    if(m_Groups != null)
                    {
                        m_grps.AddRange(m_Groups.Split(','));
                    }

                    if(m_Status == "Inactive")
                    {
                        m_Inactive = true;
                    }
                    else
                    {
                        m_Inactive = false;
                    }

                    // AssumeUniversal treats a string without an offset as UTC, as WFT mode writes
                    // it, and the result comes back as local time. A bad value is logged but does
                    // not set Rejected: the string is cleared, so Save drops it, and m_ExpOn keeps
                    // its earlier value.
                    if(m_ExpireOn != null && m_ExpireOn.Length > 0)
                    {
                        try
                        {
                            m_ExpOn = DateTime.Parse(m_ExpireOn, null, DateTimeStyles.AssumeUniversal);
                        }
                        catch
                        {
                            vcontext.Logger.Log("REJECTED: Invalid expiration date time: {0}, expiration skipped.", m_ExpireOn);
                            m_ExpireOn = null;
                        }
                    }

                    // Any Role other than "HostAdmin" or "TempUser", including none, gives an
                    // ordinary user.
                    if(m_Role == "HostAdmin")
                    {
                        m_urole = UserRole.Admin;
                    }
                    else if(m_Role == "TempUser")
                    {
                        m_urole = UserRole.Temporary;
                    }
                    else
                    {
                        m_urole = UserRole.User;
                    }

                    if(m_Chroot == "True")
                    {
                        m_chrt = true;
                    }
                    else
                    {
                        m_chrt = false;
                    }
                }
            }

            // The optional hook sees the user in both phases, after phase one's conversions.
            if(vcontext.UserValidator != null)
            {
                vcontext.UserValidator(vcontext, this);
            }

            if(vcontext.Phase == ValidatePhase.Two)
            {
                // Each unknown group ID logs and rejects the user. The message names the user by
                // FullName, which non-WFT phase one fills from Login when it is empty.
                foreach(string gstr in m_grps)
                {
                    if(vcontext.Host.QueryGroupByID(gstr) == null)
                    {
                        vcontext.Logger.Log("REJECTED: Invalid group id: {0} for user: {1}", gstr, m_FullName);
                        Rejected = true;
                    }
                }

                // In WFT mode the path is built from the linked folder. Otherwise the path is
                // looked up on the host.
                if(vcontext.Mode == ValidateMode.WFT)
                {
                    // The path is rebuilt from scratch. The first top folder whose tree holds
                    // m_deffolder supplies it, and the null check skips the rest. With no linked
                    // folder, or one found in no top folder, the attribute is left out.
                    m_DefaultFolder = null;

                    foreach(TopFolder tf in vcontext.Host.TopFolders)
                    {
                        if(m_deffolder != null && m_DefaultFolder == null)
                        {
                            m_DefaultFolder = tf.QueryFolderPath(m_deffolder);
                        }
                    }
                }
                else if(m_DefaultFolder != null && m_DefaultFolder.Length > 0)
                {
                    // The string is read in the form TopFolder.QueryFolderPath builds, such as
                    // "Home:11" or "Shared:/Top/a". A path the host cannot resolve rejects the
                    // user.
                    m_deffolder = vcontext.Host.QueryFolderByPath(m_DefaultFolder);

                    if(m_deffolder == null)
                    {
                        vcontext.Logger.Log("REJECTED: Invalid default folder '{0}' for user '{1}'.", m_DefaultFolder, m_Login);
                        Rejected = true;
                    }
                    else if(vcontext.Mode == ValidateMode.DMZ && m_DefaultFolder.StartsWith("Home") && m_deffolder is TopFolder == false)
                    {
                        // If we start with the word Home, we must be a home folder and nothing other then a top folder... Move back up..

                        vcontext.Logger.Log("REJECTED: Invalid default folder '{0}' for user '{1}', Transfer cannot default to a subfolder of a home folder.", m_DefaultFolder, m_Login);
                        Rejected = true;
                    }
                }

                // Set only in phase two, after the group and folder checks, even when they
                // rejected the user.
                Validated = true;
            }
        }

        /// <summary>
        /// Writes only the string forms. For WFT output, both validation phases must run before
        /// this, or the typed changes are lost.
        /// </summary>
        public override void Save(XmlTextWriter writer)
        {
            // ID and Login are always written, and every other attribute only when its string is
            // non-null. Password is written as stored, with no conversion.
            writer.WriteStartElement("User");

            writer.WriteAttributeString("ID", m_ID);
            writer.WriteAttributeString("Login", m_Login);

            if(m_FullName != null)
            {
                writer.WriteAttributeString("FullName", m_FullName);
            }

            if(m_Email != null)
            {
                writer.WriteAttributeString("Email", m_Email);
            }

            if(m_Password != null)
            {
                writer.WriteAttributeString("Password", m_Password);
            }

            if(m_PasswordFormat != null)
            {
                writer.WriteAttributeString("PasswordFormat", m_PasswordFormat);
            }

            if(m_ChangePassword != null)
            {
                writer.WriteAttributeString("ChangePassword", m_ChangePassword);
            }

            if(m_OldPasswords != null)
            {
                writer.WriteAttributeString("OldPasswords", m_OldPasswords);
            }

            if(m_Groups != null)
            {
                writer.WriteAttributeString("Groups", m_Groups);
            }

            if(m_SSHFingerPrint != null)
            {
                writer.WriteAttributeString("SSHFingerPrint", m_SSHFingerPrint);
            }

            if(m_Status != null)
            {
                writer.WriteAttributeString("Status", m_Status);
            }

            if(m_ExpireOn != null)
            {
                writer.WriteAttributeString("ExpireOn", m_ExpireOn);
            }

            if(m_Role != null)
            {
                writer.WriteAttributeString("Role", m_Role);
            }

            if(m_Notes != null)
            {
                writer.WriteAttributeString("Notes", m_Notes);
            }

            if(m_Chroot != null)
            {
                writer.WriteAttributeString("Chroot", m_Chroot);
            }

            if(m_DefaultFolder != null)
            {
                writer.WriteAttributeString("DefaultFolder", m_DefaultFolder);
            }

            writer.WriteEndElement();
        }
    }
}
