/*
 * Models a host: its name, passphrase, password policy, default home folder perms, and the access
 * rules, optional LDAP authentication, groups, users and top folders it owns. Load takes
 * attributes into string fields and hands each child element to that child type's own Load. The
 * password policy is kept twice, as typed fields and as attribute strings, and phase One of
 * ValidateSettings copies one form into the other: typed to strings in server mode, strings to
 * typed with range clamping otherwise. Validation then runs the host hook and every child's
 * ValidateSettings with vcontext.Host pointing at this host, and phase Two allows at most one root
 * shared folder.
 */
using System;
using System.Xml;
using System.Collections.Generic;
using Priveren.Common.Util;
using Util = Priveren.Common.Util;

namespace Priveren.ServerPackage
{
    /// <summary>
    /// Summary description for Host.
    /// </summary>
    public class Host:IdentityNode
    {
        string       m_Name;
        string         m_Passphrase;
        /// <summary>
        /// Typed password policy; in server mode these are the source for the string fields below,
        /// and in other modes they are overwritten from those strings during phase One validation.
        /// </summary>
        PasswordStrength    m_pwdstr = PasswordStrength.Medium;
        /// <summary>
        /// -1 means no minimum is set; in server mode it turns into a null PasswordMinChar, so Save
        /// omits the attribute.
        /// </summary>
        int                 m_pwdminchr = -1;
        int                 m_pwdhist = 0;
        PasswordFormat           m_pwdfmt = PasswordFormat.PlainText;
        string          m_DefaultHomeFolderPerms;

        /// <summary>
        /// String forms of the policy as read from or written to XML. Until Load or validation
        /// changes them, these defaults are what non-server validation parses: "Medium" gives
        /// Medium, "6" gives 6, "0" gives 0, and "Plain" matches no known format name and so falls
        /// back to PlainText.
        /// </summary>
        string m_PasswordStrength = "Medium";
        string m_PasswordMinChar = "6";
        string m_PasswordHistory = "0";
        string m_PasswordFormat = "Plain";

        List<AccessRule>    m_rules     = new List<AccessRule>();
        /// <summary>
        /// Stays null unless an LDAPAuthentication element is loaded or AddExternalAuthentation is
        /// called; validation and Save skip it while null.
        /// </summary>
        LDAPAuthentication  m_auth;
        List<Group>         m_grps = new List<Group>();
        List<User>          m_usrs = new List<User>();
        List<TopFolder>     m_folders = new List<TopFolder>();

        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public string Name
        {
            get {return m_Name;}
            set {m_Name=value;}
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public string Passphrase
        {
            get {return m_Passphrase;}
            set {m_Passphrase=value;}
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// Get the default perms for Home folders created in this domain
        /// </summary>
        //--------------------------------------------------------------------
        public string DefaultHomeFolderPerms
        {
            get { return m_DefaultHomeFolderPerms; }
            set { m_DefaultHomeFolderPerms = value; }
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public PasswordStrength PasswordStrength
        {
            get {return m_pwdstr;}
            set {m_pwdstr=value;}
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public int DMZPasswordStrength
        {
            // Maps the strength to a number: High gives 20, Medium gives 10, and Low or any other
            // value gives 7.
            get {
                if (m_pwdstr == PasswordStrength.High)
                    return 20;
                if (m_pwdstr == PasswordStrength.Medium)
                    return 10;
                return 7;
            }
            set
            {
                // Inverse mapping by threshold, so 25 sets High, 15 sets Medium and 7 sets Low;
                // each value the getter returns maps back to the same strength.
                if (value >= 20)
                    m_pwdstr = PasswordStrength.High;
                else if (value >= 10)
                    m_pwdstr = PasswordStrength.Medium;
                else
                    m_pwdstr = PasswordStrength.Low;
            }
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public PasswordFormat PasswordFormat
        {
            get { return m_pwdfmt; }
            set { m_pwdfmt = value; }
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public int PasswordMinChar
        {
            get {return m_pwdminchr;}
            set {m_pwdminchr=value;}
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public int PasswordHistory
        {
            get {return m_pwdhist;}
            set {m_pwdhist=value;}
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public LDAPAuthentication ExternalAuthentication
        {
            // There is no setter; the value is replaced only by Load or AddExternalAuthentation.
            get {return m_auth;}
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public List<AccessRule> AccessRules
        {
            // The live list is returned, so callers that add or remove rules change what Save and
            // validation see.
            get {return m_rules;}
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public List<Group> Groups
        {
            get {return m_grps;}
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public List<User> Users
        {
            get {return m_usrs;}
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public List<TopFolder> TopFolders
        {
            get {return m_folders;}
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public Host(ServerSummary summ):base(summ)
        {
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        /// <param name="gid"></param>
        /// <returns></returns>
        //--------------------------------------------------------------------
        public Group QueryGroupByID (string gid)
        {
            // Linear scan in list order; with duplicate IDs the first group wins, and null comes
            // back when nothing matches.
            foreach (Group grp in m_grps)
            {
                if (grp.ID == gid)
                    return grp;
            }            
            return null;
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        /// <param name="uid"></param>
        /// <returns></returns>
        //--------------------------------------------------------------------
        public User QueryUserByID (string uid)
        {
            // Same first-match scan as QueryGroupByID; null is returned when no user has this ID.
            foreach (User usr in m_usrs)
            {
                if (usr.ID == uid)
                    return usr;
            }            
            return null;
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        /// <param name="path"></param>
        /// <returns></returns>
        //--------------------------------------------------------------------
        public Folder QueryFolderByPath(string path)
        {
            // The path is split on ':'. For example, "Home:u1:docs" gives ["Home", "u1", "docs"],
            // and a path with no colon gives fewer than two parts and so yields null.
            string[] vals = path.Split(new char[]{':'});
            if(vals.Length < 2)
                return null;

            if(vals[0] == "Home")
            {
                foreach(TopFolder tf in m_folders)
                {
                    // Only Home top folders that have an Owner can match, and the owner's ID must
                    // equal the second part.
                    if(tf.Owner != null && tf.Type == TopFolderType.Home)
                    {
                        if(vals[1] != tf.Owner.ID)
                            continue;

                        // "Home:u1" returns the home top folder itself; with a third part, only
                        // vals[2] is passed on, so any further colon-separated parts are ignored.
                        if(vals.Length < 3) 
                            return tf;

                        // else sub folder?
                        return tf.QueryFolderByPath(vals[2]);

                    }
                }            
            }
            else if(vals[0] == "Shared")
            {
                // The first character of the second part is dropped and the rest is split on '/'.
                // For example, "Shared:/a/b" gives subs ["a", "b"].
                string[] subs = vals[1].Substring(1).Split(new char[]{'/'});
                foreach(TopFolder tf in m_folders)
                {
                    // Empty name means the root shared folder
                    if(tf.Type == TopFolderType.Shared)
                    {
                        // With no path segments, only an unnamed shared top folder, the root, is
                        // accepted as a match.
                        if(subs.Length == 0)
                        {
                            if(tf.Name == null || tf.Name.Length == 0)
                                return tf; // if sub len is 0, then this is the root folder in question, return root folder
                            
                            continue;
                        }

                        // The root shared folder's children appear at the top level of shared
                        // paths, so the full segment list is searched under it before the top
                        // folder's own name is checked.
                        if(tf.Name == null || tf.Name.Length == 0)
                        {
                            // Search for an non-root folder
                            Folder searchedSub = tf.QueryFolderByPath(subs);
                            if(searchedSub != null)
                                return searchedSub;
                        }
                        // A named shared top folder matches on the first segment. Top folders are
                        // tried in list order, and the first one that yields a folder wins.
                        if(tf.Name == subs[0])
                        {
                            // If only a single string, then this was the folder it was looking for
                            if(subs.Length == 1)
                                return tf;
                    
                            // The segments after the first one are handed to the top folder's own
                            // lookup via TrimFirstElement; if that finds nothing, the scan moves
                            // on to the next top folder.
                            SubFolder sf = tf.QueryFolderByPath(Util.DataTypes.TrimFirstElement(subs));
                            if(sf != null)
                                return sf;
                        }
                    }
                }            
            }
            return null;
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        /// <param name="reader"></param>
        //--------------------------------------------------------------------
        public override void Load(XmlTextReader reader)
        {
            // Same pattern as the other nodes: note whether the element is empty, read the
            // attributes, then walk the children until the matching end tag.
            bool emptyElt = reader.IsEmptyElement;

            // get attributes
            for (bool more=reader.MoveToFirstAttribute(); more;
                more=reader.MoveToNextAttribute())
            {
                // Values are stored as strings without parsing; conversion and range checks wait
                // for ValidateSettings, so a bad number fails there rather than here.
                switch (reader.Name)
                {
                case "Name":
                    m_Name	 = reader.Value;
                    break;
                case "Passphrase":
                    m_Passphrase = reader.Value;
                    break;
                case "PasswordStrength":
                    m_PasswordStrength = reader.Value;
                    break;
                case "PasswordMinChar":
                    m_PasswordMinChar = reader.Value;
                    break;
                case "PasswordHistory":
                    m_PasswordHistory = reader.Value;
                    break;
                case "PasswordFormat":
                    m_PasswordFormat = reader.Value;
                    break;
                case "DefaultHomeFolderPerms":
                    m_DefaultHomeFolderPerms = reader.Value;
                    break;
                default:
                    throw new Util.SimpleException("Invalid attribute for host: {0}", reader.Name);
                }
            }
            // if it is not an empty element
            if(!emptyElt)
            {
                // loop thru the reader
                while (reader.Read())
                {
                    // Nodes inside the host tag
                    switch (reader.NodeType)
                    {
                        case XmlNodeType.Element:
                            // Each child's Load consumes its own subtree up to its end tag, so
                            // this loop next sees a sibling or the Host end tag. Children may
                            // appear in any order and any number of times.
                            if (reader.Name == "AccessList")
                            {
                                // Load access rules!
                                LoadAccessList(reader);
                            }
                            else if (reader.Name == "LDAPAuthentication")
                            {
                                // A second LDAPAuthentication element replaces the first. Every
                                // child receives the same Root passed down from this node.
                                m_auth = new LDAPAuthentication(Root);
                                m_auth.Load(reader);
                            }
                            else if (reader.Name == "Group")
                            {
                                // Load a group
                                Group grp = new Group(Root);
                                grp.Load(reader);
                                m_grps.Add(grp);
                            }
                            else if (reader.Name == "User")
                            {
                                // Load a user
                                User usr = new User(Root);
                                usr.Load(reader);
                                m_usrs.Add(usr);
                            }
                            else if (reader.Name == "TopFolder")
                            {
                                // Load a top folder
                                TopFolder fld = new TopFolder(Root);
                                fld.Load(reader);
                                m_folders.Add (fld);
                            }
                            else
                            {
                                throw new Util.SimpleException("Invalid element: {0}", reader.Name);
                            }
                            break;

                        // Only </Host> ends the loop; stray end tags mean the structure is not
                        // what this parser expects.
                        case XmlNodeType.EndElement:
                            if(reader.Name == "Host")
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
        /// <param name="reader"></param>
        //--------------------------------------------------------------------
        private void LoadAccessList(XmlTextReader reader)
        {
            // A self-closing <AccessList/> adds no rules and returns with the reader still on that
            // element.
            if(!reader.IsEmptyElement)
            {
                // loop thru the reader
                while (reader.Read())
                {
                    // Elements inside the accesslist tag
                    switch (reader.NodeType)
                    {
                        case XmlNodeType.Element:
                            // Allow and Deny elements are both loaded as AccessRule objects, in
                            // document order, which Save keeps.
                            if(reader.Name == "Allow"   // Load a rule!
                                || reader.Name == "Deny")
                            {
                                AccessRule ar = new AccessRule(Root);
                                ar.Load(reader);
                                m_rules.Add (ar);
                            }
                            else
                            {
                                throw new Util.SimpleException("Invalid element: {0}", reader.Name);
                            }
                            break;
                        case XmlNodeType.EndElement:
                            if(reader.Name == "AccessList")
                                return;
                            throw new Util.SimpleException("Invalid element end: {0}", reader.Name);
                    }
                }
            }
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// Create a new group and add it to this host.
        /// </summary>
        //--------------------------------------------------------------------
        public Group AddGroup(string id)
        {
            // No duplicate check is made; a repeated ID adds a second group that QueryGroupByID
            // will never return, because the earlier one matches first.
            Group grp = new Group(Root);
            grp.ID = id;
            m_grps.Add(grp);
            return grp;
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public User AddUser(string id)
        {
            User usr = new User(Root);
            usr.ID = id;
            m_usrs.Add(usr);
            return usr;
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public TopFolder AddTopFolder()
        {
            // The new folder has no type or name set here; the caller must fill them in before
            // validation and lookups treat it correctly.
            TopFolder fld = new TopFolder(Root);
            m_folders.Add(fld);
            return fld;
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public AccessRule AddAccessRule()
        {
            AccessRule rule = new AccessRule(Root);
            m_rules.Add(rule);
            return rule;
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        //--------------------------------------------------------------------
        public LDAPAuthentication AddExternalAuthentation()
        {
            // Any existing authentication object is discarded and a new empty one takes its place.
            m_auth = new LDAPAuthentication(Root);
            return m_auth;
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        /// <param name="vcontext"></param>
        //--------------------------------------------------------------------
        public override void ValidateSettings (ValidateContext vcontext)
        {
            // vcontext.Host is set for the length of child validation so that rules, folders,
            // groups and users can refer to their owning host; it is cleared afterwards.
            vcontext.Host = this;
             if (vcontext.Phase == ValidatePhase.One)
             {
                // Must be at least a host name.
                if (m_Name == null || m_Name.Length == 0)
                {
                    // Rejected is set, but validation continues, so later problems and all
                    // children still get checked and logged.
                    vcontext.Logger.Log ("REJECTED: Missing host name");
                    Rejected = true;
                }

                // Print it out always
                vcontext.Logger.Log("INFO: Validating host '{0}'", m_Name);

                // Server mode turns the typed policy into attribute strings for Save. Medium, a
                // minimum of -1, a history of 0 and PlainText all become null, so Save writes no
                // attribute for them.
                if (vcontext.Mode == ValidateMode.Server)
                {
                    if (m_pwdstr == PasswordStrength.High)
                        m_PasswordStrength = "High";
                    else
                    {
                        if (m_pwdstr == PasswordStrength.Low)
                            m_PasswordStrength = "Low";
                        else
                            m_PasswordStrength = null;
                    }
                    if (m_pwdminchr > -1)
                        m_PasswordMinChar = m_pwdminchr.ToString();
                    else
                        m_PasswordMinChar = null;

                    if (m_pwdhist > 0)
                        m_PasswordHistory = m_pwdhist.ToString();                    
                    else
                        m_PasswordHistory = null;

                    // Only the two hashed formats get a name; everything else, including
                    // PlainText, is saved with no PasswordFormat attribute.
                    if (m_pwdfmt == PasswordFormat.SHA512Salted)
                        m_PasswordFormat = "SHA512Salted";
                    else if (m_pwdfmt == PasswordFormat.SHA256)
                        m_PasswordFormat = "SHA256";
                    else
                        m_PasswordFormat = null;
                }
                else
                {
                    // Validate its in range
                    if(vcontext.Mode == ValidateMode.DMZ && m_Name != null && m_Name.Length > 128)
                    {
                        // Only DMZ mode truncates; for example, a 200-character name is cut to its
                        // first 128 characters.
                        vcontext.Logger.Log("INFO: Host name is too long, truncating to 128 characters.");
                        m_Name = m_Name.Substring(0, 128);
                    }

                    // The comparison is exact and case-sensitive; null, "medium" or any other
                    // unknown value gives Medium.
                    if (m_PasswordStrength == "High")
                        m_pwdstr = PasswordStrength.High;
                    else if (m_PasswordStrength == "Low")
                        m_pwdstr = PasswordStrength.Low;
                    else
                        m_pwdstr = PasswordStrength.Medium;

                    // TryParse writes 0 on failure and also fails for null. The log says REJECTED,
                    // but the Rejected flag is not set; the value just falls back to 6.
                    if (!int.TryParse (m_PasswordMinChar, out m_pwdminchr))
                    {
                        vcontext.Logger.Log ("REJECTED: Minimun password length {0} is not a number, set to 6.", m_PasswordMinChar);
                        m_pwdminchr = 6;
                    }
                    // Clamped to the range 6 to 200: "4" becomes 6, "250" becomes 200, and "12"
                    // stays 12.
                    if (m_pwdminchr < 6)
                    {
                        vcontext.Logger.Log ("INFO: Minimum password length is too short, increased to 6 chars.");
                        m_pwdminchr = 6;
                    }
                    else if (m_pwdminchr > 200)
                    {
                        vcontext.Logger.Log ("INFO: Minimum password length is too high, reduced to 200 chars.");
                        m_pwdminchr = 200;
                    }                                            

                    // Clamped to 0 to 99 after parsing: "abc" becomes 0, "-3" becomes 0, and "150"
                    // becomes 99. The "0" default parses to 0 with no log entry.
                    if (!int.TryParse (m_PasswordHistory, out m_pwdhist))
                    {
                        vcontext.Logger.Log ("REJECTED: Password history {0} is not a number, set to 0.", m_PasswordHistory);
                        m_pwdhist = 0;
                    }
                    if (m_pwdhist < 0)
                    {
                        vcontext.Logger.Log ("INFO: Password history cannot be negative, set to 0.");
                        m_pwdhist = 0;
                    }
                    else if (m_pwdhist > 99)
                    {
                        vcontext.Logger.Log ("INFO: Password history cannot be greater than 99, set to 99.");
                        m_pwdhist = 99;
                    }

                    // An unknown format string, such as the "Plain" default, gives PlainText.
                    if (m_PasswordFormat == "SHA512Salted")
                        m_pwdfmt = PasswordFormat.SHA512Salted;
                    else if (m_PasswordFormat == "SHA256")
                        m_pwdfmt = PasswordFormat.SHA256;
                    else
                        m_pwdfmt = PasswordFormat.PlainText;

                    // A null value is allowed. An invalid perm string is logged and cleared, so
                    // Save then omits it.
                    if (m_DefaultHomeFolderPerms != null && !Util.PermsConverter.IsValidPermStr(m_DefaultHomeFolderPerms))
                    {
                        vcontext.Logger.Log("REJECTED: Invalid folder perm '{0}'.", m_DefaultHomeFolderPerms);
                        m_DefaultHomeFolderPerms = null;
                    }
                }
            }
            // Do this custom thing always, even if operation is server
            if (vcontext.HostValidator != null)
            {
                // The host hook runs in every phase and mode, after the phase One conversions and
                // before any child is validated.
                vcontext.HostValidator(vcontext, this);
            }             
           

            // validate kids
            foreach(AccessRule ar in m_rules)
            {
                ar.ValidateSettings (vcontext);
            }
            if (m_auth != null)
            {
                m_auth.ValidateSettings(vcontext);
            }

            // Validate topfolders
            foreach(TopFolder tf in m_folders)
            {
                tf.ValidateSettings (vcontext);
            }

            // Validate groups
            foreach(Group grp in m_grps)
            {
                grp.ValidateSettings (vcontext);
            }

            // Validate users
            foreach(User usr in m_usrs)
            {
                usr.ValidateSettings (vcontext);
            }

            // Cleared once the children are done, so validation outside this host does not see a
            // stale host.
            vcontext.Host = null;

            if (vcontext.Phase == ValidatePhase.Two)
            {
                // Counts shared top folders with a null or empty name, which mark the root of the
                // shared tree. For example, two unnamed shared folders give a count of 2 and
                // reject the host.
                int root_top_folders = 0;
                foreach(TopFolder tf in m_folders)
                {
                    if(tf.Type == TopFolderType.Shared)
                    {
                        if(tf.Name == null || tf.Name.Length == 0)
                        {
                            root_top_folders += 1;
                        }
                    }
                }
                if (root_top_folders > 1)
                {
                    vcontext.Logger.Log("REJECTED: Too many top level shared folders are marked as 'root', counted: {0} but only 1 is allowed.", root_top_folders);
                    Rejected = true;
                }
                // Validated is set even when the host was rejected in this phase; the two flags
                // are separate.
                Validated = true;
            }
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        /// <param name="writer"></param>
        //--------------------------------------------------------------------
        public override void Save (XmlTextWriter writer)
        {
            writer.WriteStartElement ("Host");
            // Name is always written. The optional attributes below appear only when non-null,
            // which after server-mode validation means only non-default policy values.
            writer.WriteAttributeString ("Name", m_Name);
            if(m_Passphrase != null)
                writer.WriteAttributeString ("Passphrase", m_Passphrase);
            if(m_PasswordFormat != null)
                writer.WriteAttributeString ("PasswordFormat", m_PasswordFormat);
            if(m_PasswordStrength != null)
                writer.WriteAttributeString ("PasswordStrength", m_PasswordStrength);
            if(m_PasswordMinChar != null)
                writer.WriteAttributeString ("PasswordMinChar", m_PasswordMinChar);
            if(m_PasswordHistory != null)
                writer.WriteAttributeString ("PasswordHistory", m_PasswordHistory);
            if(m_DefaultHomeFolderPerms != null)
                writer.WriteAttributeString("DefaultHomeFolderPerms", m_DefaultHomeFolderPerms);

            // Save out the access list
            if(m_rules.Count > 0)
            {
                // The AccessList wrapper is written only when there are rules, which matches
                // LoadAccessList reading Allow and Deny only inside it.
                writer.WriteStartElement ("AccessList");
                foreach(AccessRule ar in m_rules)
                {
                    ar.Save(writer);
                }
                writer.WriteEndElement ();
            }
            
            // Save out the authentication
            if (m_auth != null)
            {
                // Children are saved as rules, authentication, groups, users, then top folders.
                // This order differs from the validation order, but Load accepts any order.
                m_auth.Save (writer);
            }

            // Save out groups
            foreach(Group grp in m_grps)
            {
                grp.Save(writer);
            }

            // Save out users
            foreach(User usr in m_usrs)
            {
                usr.Save(writer);
            }

            // Save out topfolders
            foreach(TopFolder tf in m_folders)
            {
                tf.Save(writer);
            }

            writer.WriteEndElement ();
        }        
    }

}
