/*
 * Models the folder tree of a server package, in which top folders and subfolders hold
 * permissions, files and nested subfolders, and each node reads itself from XML and writes itself
 * back. Load walks the reader recursively: each folder or file reads its own element up to its
 * matching end tag and builds its children with the same Root. ValidateSettings is called once for
 * each phase, and each folder passes the same context down to its permissions, files and
 * subfolders, so each phase sweeps the whole tree. In phase one, attribute strings and typed
 * values are copied in the direction the mode picks; phase two resolves references such as folder
 * owners and file locations on disk. Path helpers turn a folder into a host path string and turn a
 * path back into a folder.
 */
#region Using Directives

using System;
using System.Xml;
using System.Collections.Generic;

using Priveren.Common.Util;

#endregion

namespace Priveren.ServerPackage
{
    /// <summary>
    /// A SubFolder that also carries a kind, Home or Shared, and an owning user for home folders.
    /// Its own ValidateSettings does not call the base name check, so a top folder may have no
    /// Name.
    /// </summary>
    public class TopFolder : SubFolder
    {
        public TopFolder(ServerSummary summ) : base(summ)
        {
        }

        /// <summary>
        /// Each value is kept twice: m_Type and m_Owner hold the XML attribute strings that Load
        /// and Save use, while m_ftype and m_ownuser hold the typed forms behind the properties.
        /// ValidateSettings copies one into the other.
        /// </summary>
        private TopFolderType m_ftype = TopFolderType.Shared;
        private string m_Type = null;
        private string m_Owner = null;
        private User m_ownuser = null;

        /// <summary>
        /// Setting this changes only the typed kind; in WFT mode the Type attribute follows it in
        /// phase one of ValidateSettings.
        /// </summary>
        public TopFolderType Type
        { 
            get
            {
                return m_ftype;
            }

            set
            {
                m_ftype = value;
            }
        }

        /// <summary>
        /// A User object, not an ID; its ID reaches the Owner attribute only in phase two of WFT
        /// validation.
        /// </summary>
        public User Owner 
        { 
            get
            {
                return m_ownuser;
            }

            set
            {
                m_ownuser = value;
            }
        }

        /// <summary>
        /// Reads the current TopFolder element: first its attributes, then each child element until
        /// the matching end tag. Any unknown attribute or child, or a stray end tag, throws
        /// SimpleException.
        /// </summary>
        public override void Load(XmlTextReader reader)
        {
            // IsEmptyElement describes the element node, so it must be read before the reader
            // moves onto the attributes. An element written as <TopFolder .../> has no children or
            // end tag, so the child loop is skipped.
            bool bEmpty = reader.IsEmptyElement;

            for(bool b = reader.MoveToFirstAttribute(); b; b = reader.MoveToNextAttribute())
            {
                switch(reader.Name)
                {
                    case "Type":
                        // Only the raw string is kept here; phase one of ValidateSettings turns it
                        // into m_ftype.
                        m_Type = reader.Value;
                        break;

                    case "Name":
                        Name = reader.Value;
                        break;

                    case "Owner":
                        m_Owner = reader.Value;
                        break;

                    default:
                        throw new SimpleException("Invalid attribute for top folder: {0}", reader.Name);
                }
            }

            if(bEmpty != true)
            {
                while(reader.Read() == true)
                {
                    switch(reader.NodeType)
                    {
                        case XmlNodeType.Element:
                            if(reader.Name == "Perm")
                            {
                                // File and SubFolder loads read their own element through its end
                                // tag before this loop goes on reading.
                                Perm p = new Perm(this.Root);
                                p.Load(reader);
                                this.Perms.Add(p);
                            }
                            else if(reader.Name == "File")
                            {
                                File f = new File(this.Root);
                                f.Load(reader);
                                this.Files.Add(f);
                            }
                            else if(reader.Name == "SubFolder")
                            {
                                SubFolder sf = new SubFolder(this.Root);
                                sf.Load(reader);
                                this.Folders.Add(sf);
                            }
                            else
                            {
                                throw new SimpleException("Invalid element: {0}", reader.Name);
                            }

                            break;

                        case XmlNodeType.EndElement:
                            // End tags of nested children are read by the children's own Load
                            // calls, so the only end tag this loop should see is TopFolder's;
                            // returning leaves the reader on it.
                            if(reader.Name == "TopFolder")
                            {
                                return;
                            }

                            throw new SimpleException("Invalid end element: {0}", reader.Name);
                    }
                }
            }
        }

        /// <summary>
        /// The caller runs this once per phase. Each run does this folder's phase-one work, then
        /// its children, then its phase-two work, and marks it validated only in phase two.
        /// </summary>
        public override void ValidateSettings(ValidateContext vcontext)
        {
            if(vcontext.Phase == ValidatePhase.One)
            {
                // In WFT mode the typed kind becomes the attribute: Home gives "Home", and Shared
                // gives null, so Save leaves Type out.
                if(vcontext.Mode == ValidateMode.WFT)
                {
                    if(m_ftype == TopFolderType.Home)
                    {
                        m_Type = "Home";
                    }
                    else
                    {
                        m_Type = null;
                    }
                }
                else
                {
                    // Any Type other than exactly "Home", including no Type at all, reads as
                    // Shared.
                    if(m_Type == "Home")
                    {
                        m_ftype = TopFolderType.Home;
                    }
                    else
                    {
                        m_ftype = TopFolderType.Shared;
                    }

                    if(m_ftype == TopFolderType.Home)
                    {
                        // Only home folders need an owner ID here; phase two checks whether that
                        // ID names a user on the host.
                        if(m_Owner == null || m_Owner.Length == 0)
                        {
                            vcontext.Logger.Log("REJECTED: Missing owner id for folder, owner required for home folders");
                            Rejected = true;
                        }
                    }
                }
            }

            // The optional hook sees this folder in both phases, before its children are
            // validated.
            if(vcontext.TopFolderValidator != null)
            {
                vcontext.TopFolderValidator(vcontext, this);
            }

            // Children are validated in this order: permissions, then files, then subfolders. Each
            // gets the same context and phase.
            foreach(Perm p in this.Perms)
            {
                p.ValidateSettings(vcontext);
            }

            foreach(File f in this.Files)
            {
                f.ValidateSettings(vcontext);
            }

            foreach(SubFolder sf in this.Folders)
            {
                sf.ValidateSettings(vcontext);
            }

            if(vcontext.Phase == ValidatePhase.Two)
            {
                if(vcontext.Mode == ValidateMode.WFT)
                {
                    // A home folder with no linked user clears the attribute, so Save omits Owner.
                    if(m_ownuser != null)
                    {
                        m_Owner = m_ownuser.ID;
                    }
                    else
                    {
                        m_Owner = null;
                    }
                }
                else
                {
                    // A stored ID is looked up on the host; for example, Owner="11" must match a
                    // user with ID "11". In DMZ mode that user may not be Temporary. A shared
                    // folder with an Owner is checked the same way.
                    if(m_Owner != null)
                    {
                        m_ownuser = vcontext.Host.QueryUserByID(m_Owner);

                        if(m_ownuser == null)
                        {
                            vcontext.Logger.Log("REJECTED: Invalid owner id: {0} for folder: ", m_Owner);
                            Rejected = true;
                        }
                        else if(vcontext.Mode == ValidateMode.DMZ && m_ownuser.UserRole == UserRole.Temporary)
                        {
                            vcontext.Logger.Log("REJECTED: Temp users do not have a home folder, cannot use {0}", m_Owner);
                            Rejected = true;
                        }
                    }
                }

                Validated = true;
            }
        }

        /// <summary>
        /// Type and Owner must be written before CommonSave, because CommonSave writes Name and
        /// then child elements, after which no attribute can be added. CommonSave also closes the
        /// TopFolder element.
        /// </summary>
        public override void Save(XmlTextWriter writer)
        {
            writer.WriteStartElement("TopFolder");

            if(m_Type != null)
            {
                writer.WriteAttributeString("Type", m_Type);
            }

            if(m_Owner != null)
            {
                writer.WriteAttributeString("Owner", m_Owner);
            }

            CommonSave(writer);
        }

        /// <summary>
        /// The path of a folder in this tree in the form Host.QueryFolderByPath reads, such as
        /// "Home:11", "Home:11:/a/b" or "Shared:/Top/a/b". A folder outside this tree gives null.
        /// </summary>
        public string QueryFolderPath(Folder folder)
        {
            string path = QueryPathOfFolder(folder);

            // A home folder with no linked owner has no ID to put in the path, so it also gives
            // null.
            if(path == null || (m_ftype == TopFolderType.Home && m_ownuser == null))
            {
                return null;
            }

            if(m_ftype == TopFolderType.Home)
            {
                return "Home:" + m_ownuser.ID + (path.Length > 0 ? ":" + path : "");
            }

            // The root shared folder has no name, so its own path is "Shared:/".
            if(Name == null || Name.Length == 0)
            {
                return "Shared:" + (path.Length > 0 ? path : "/");
            }

            // For a top folder named "Top", the folder itself gives "Shared:/Top", since its own
            // path is "".
            return "Shared:/" + Name + path;
        }
    }

    /// <summary>
    /// A named folder node with its own permissions, files and nested subfolders. TopFolder reuses
    /// its child lists, its path helpers and CommonSave.
    /// </summary>
    public class SubFolder : Folder
    {
        private string m_Name = null;
        /// <summary>
        /// The same list objects are returned by the properties, so callers may add to them
        /// directly as well as through the Add methods.
        /// </summary>
        private List<Perm> m_perms = new List<Perm>();
        private List<File> m_files = new List<File>();
        private List<SubFolder> m_folders = new List<SubFolder>();

        public string Name 
        { 
            get
            {
                return m_Name;
            }

            set
            {
                m_Name = value;
            }
        }

        public List<Perm> Perms 
        {
            get
            {
                return m_perms; 
            }
        }

        public List<File> Files 
        {
            get
            {
                return m_files; 
            }
        }

        public List<SubFolder> Folders 
        {
            get
            {
                return m_folders; 
            }
        }

        public SubFolder(ServerSummary summ) : base(summ)
        {
        }

        /// <summary>
        /// Uses the same reading scheme as TopFolder.Load, but Name is the only attribute allowed,
        /// and the loop stops at the SubFolder end tag.
        /// </summary>
        public override void Load(XmlTextReader reader)
        {
            bool bEmpty = reader.IsEmptyElement;

            for(bool b = reader.MoveToFirstAttribute(); b; b = reader.MoveToNextAttribute())
            {
                if(reader.Name == "Name")
                {
                    m_Name = reader.Value;
                }
                else
                {
                    throw new SimpleException("Invalid attribute for sub folder: {0}", reader.Name);
                }
            }

            if(bEmpty != true)
            {
                while(reader.Read() == true)
                {
                    switch(reader.NodeType)
                    {
                        case XmlNodeType.Element:
                            if(reader.Name == "Perm")
                            {
                                Perm p = new Perm(this.Root);
                                p.Load(reader);
                                m_perms.Add(p);
                            }
                            else if(reader.Name == "File")
                            {
                                File f = new File(this.Root);
                                f.Load(reader);
                                m_files.Add(f);
                            }
                            else if(reader.Name == "SubFolder")
                            {
                                SubFolder sf = new SubFolder(this.Root);
                                sf.Load(reader);
                                m_folders.Add(sf);
                            }
                            else
                            {
                                throw new SimpleException("Invalid element: {0}", reader.Name);
                            }
                            
                            break;

                        case XmlNodeType.EndElement:
                            // Nested end tags are read by the children, so any other end tag
                            // reaching here is out of place and throws.
                            if(reader.Name == "SubFolder")
                            {
                                return;
                            }

                            throw new SimpleException("Invalid element end: {0}", reader.Name);
                    }
                }
            }
        }

        /// <summary>
        /// Appends a new child that shares this folder's Root and returns it for further setup.
        /// Names are not checked, so two children can share a name; QueryFolderByPath then finds
        /// the first of them.
        /// </summary>
        public SubFolder AddFolder(string name)
        {
            SubFolder sf = new SubFolder(this.Root);
            sf.Name = name;
            m_folders.Add(sf);

            return sf;
        }

        /// <summary>
        /// The path is stored as given; it is only resolved against the package folder in phase two
        /// of File validation.
        /// </summary>
        public File AddFile(string path)
        {
            File sf = new File(this.Root);
            sf.Path = path;
            m_files.Add(sf);

            return sf;
        }

        /// <summary>
        /// The returned Perm is already in this folder's list; the caller fills in its settings.
        /// </summary>
        public Perm AddPerm()
        {
            Perm p = new Perm(this.Root);
            m_perms.Add(p);

            return p;
        }

        /// <summary>
        /// Phase one requires a non-empty name. Children are then validated, and phase two marks
        /// this folder validated after them.
        /// </summary>
        public override void ValidateSettings(ValidateContext vcontext)
        {
            if(vcontext.Phase == ValidatePhase.One)
            {
                if(m_Name == null || m_Name.Length == 0)
                {
                    vcontext.Logger.Log("REJECTED: Missing subfolder name.");
                    Rejected = true;
                }
            }

            // The optional hook sees each subfolder in both phases, before its children.
            if(vcontext.SubFolderValidator != null)
            {
                vcontext.SubFolderValidator(vcontext, this);
            }

            foreach(Perm p in m_perms)
            {
                p.ValidateSettings(vcontext);
            }

            foreach(File f in m_files)
            {
                f.ValidateSettings(vcontext);
            }

            foreach(SubFolder sf in m_folders)
            {
                sf.ValidateSettings(vcontext);
            }
            
            if(vcontext.Phase == ValidatePhase.Two)
            {
                Validated = true;
            }
        }

        /// <summary>
        /// CommonSave writes the name and children and closes the element opened here.
        /// </summary>
        public override void Save(XmlTextWriter writer)
        {
            writer.WriteStartElement("SubFolder");

            CommonSave(writer);
        }

        /// <summary>
        /// Must be called right after the start element and any extra attributes. It writes Name,
        /// then permissions, files and subfolders in that order, and ends the element the caller
        /// opened. A null Name is left out, as for an unnamed top folder.
        /// </summary>
        public void CommonSave(XmlTextWriter writer)
        {
            if(Name != null)
            {
                writer.WriteAttributeString("Name", Name);
            }

            foreach(Perm p in m_perms)
            {
                p.Save(writer);
            }

            foreach(File f in m_files)
            {
                f.Save(writer);
            }

            foreach(SubFolder sf in m_folders)
            {
                sf.Save(writer);
            }

            writer.WriteEndElement();
        }

        /// <summary>
        /// Drops the leading '/' and looks up the remaining segments, so "/a/b" gives the child "b"
        /// of the child "a". A path shorter than two characters returns this folder.
        /// </summary>
        public SubFolder QueryFolderByPath(string parts)
        {
            // The first character is dropped whatever it is. For "/" or an empty string there is
            // nothing left to look up.
            if(parts == null || parts.Length < 2)
            {
                // This is the one!

                return this;
            }

            // For example, "/a/b" becomes "a/b" and splits into "a" and "b". "/a/" splits into "a"
            // and "", so the last step looks for a child named "".
            return QueryFolderByPath(parts.Substring(1).Split(new char[]{'/'}));
        }

        public SubFolder QueryFolderByPath(string[] parts)
        {
            if(parts == null || parts.Length == 0)
            {
                // This is the one!

                return this;
            }

            // Only direct children are matched, by exact name, and the first match is taken. A
            // missing segment at any depth makes the whole lookup give null.
            foreach(SubFolder sf in m_folders)
            {
                if(sf.Name == parts[0])
                {
                    if(parts.Length == 1)
                    {
                        return sf;
                    }

                    // The search continues inside the matched child with the array that
                    // DataTypes.TrimFirstElement returns.
                    return sf.QueryFolderByPath(DataTypes.TrimFirstElement(parts));
                }
            }

            return null;
        }

        /// <summary>
        /// The "/a/b" path of a folder below this one, "" for this folder, or null when the folder
        /// is not in this tree.
        /// </summary>
        public string QueryPathOfFolder(Folder folder)
        {
            if(folder == this)
            {
                return "";
            }

            // Each subtree is searched depth-first until one returns a path; subtrees that do not
            // hold the folder give null and the loop moves on.
            foreach(SubFolder sf in m_folders)
            {
                string path = sf.QueryPathOfFolder(folder);

                if(path != null)
                {
                    // Each level prefixes its child's name. For c under a/b: c gives "", b gives
                    // "/c", a gives "/b/c" and this folder gives "/a/b/c".
                    return "/" + sf.Name + path;
                }
            }

            return null;
        }
    }

    /// <summary>
    /// A file entry in the package. It holds a path relative to the package folder, an optional
    /// date, its own permissions, and, after phase two, the FileInfo that the path resolves to on
    /// disk.
    /// </summary>
    public class File : PackageNode
    {
        private string m_Path = null;
        /// <summary>
        /// m_Date is the Date attribute string and m_fdate its typed form. m_File is filled in
        /// phase two or through DataFile.
        /// </summary>
        private string m_Date = null;
        private DateTime? m_fdate = null;
        private System.IO.FileInfo m_File;
        private List<Perm> m_perms = new List<Perm>();

        public string Path
        {
            get
            {
                return m_Path;
            }

            set
            {
                m_Path = value;
            }
        }

        public DateTime? FileDate
        {
            get
            {
                return m_fdate;
            }

            set
            {
                m_fdate = value;
            }
        }

        public System.IO.FileInfo DataFile
        {
            get
            {
                return m_File;
            }

            set
            {
                m_File = value;
            }
        }

        public List<Perm> Permissions
        {
            get
            {
                return m_perms;
            }
        }

        public File(ServerSummary summ) : base(summ)
        {
        }

        /// <summary>
        /// Reads Path and Date, then Perm children up to the File end tag. Anything else throws
        /// SimpleException.
        /// </summary>
        public override void Load(XmlTextReader reader)
        {
            bool bEmpty = reader.IsEmptyElement;

            for(bool b = reader.MoveToFirstAttribute(); b; b = reader.MoveToNextAttribute())
            {
                switch(reader.Name)
                {
                    case "Path":
                        m_Path = reader.Value;
                        break;

                    case "Date":
                        m_Date = reader.Value;
                        break;

                    default:
                        throw new SimpleException("Invalid attribute for file: {0}", reader.Name);
                }
            }

            if(bEmpty != true)
            {
                while(reader.Read() == true)
                {
                    switch(reader.NodeType)
                    {
                        case XmlNodeType.Element:
                            // Perm is the only child element a file may have.
                            if(reader.Name == "Perm")
                            {
                                Perm p = new Perm(this.Root);
                                p.Load(reader);
                                m_perms.Add(p);
                            }
                            else
                            {
                                throw new SimpleException("Invalid element: {0}", reader.Name);
                            }
                            break;

                        case XmlNodeType.EndElement:
                            if(reader.Name == "File")
                            {
                                return;
                            }

                            throw new SimpleException("Invalid element end: {0}", reader.Name);
                    } 
                }
            }
        }

        public Perm AddPerm()
        {
            Perm p = new Perm(this.Root);
            m_perms.Add(p);

            return p;
        }

        /// <summary>
        /// Phase one checks the path and copies the date in the mode's direction. Phase two
        /// resolves the path under the package folder and requires the file to exist there.
        /// </summary>
        public override void ValidateSettings(ValidateContext vcontext)
        {
            if(vcontext.Phase == ValidatePhase.One)
            {
                if(m_Path == null || m_Path.Length == 0)
                {
                    vcontext.Logger.Log("REJECTED: Missing path for file");
                    Rejected = true;
                }

                if(vcontext.Mode == ValidateMode.WFT)
                {
                    // A set date is written as UTC in the sortable "s" pattern
                    // yyyy-MM-ddTHH:mm:ss, with no offset. An unset date clears the attribute, so
                    // Save omits it.
                    if(m_fdate.HasValue == true)
                    {
                        // We want UTC...

                        m_Date = m_fdate.GetValueOrDefault().ToUniversalTime().ToString("s");
                    }
                    else
                    {
                        m_Date = null;
                    }
                }
                else
                {
                    // A missing or empty Date leaves m_fdate as it is. A string that
                    // DateTime.Parse cannot read rejects the file instead of throwing.
                    if(m_Date != null && m_Date.Length > 0)
                    {
                        try
                        {
                            m_fdate = DateTime.Parse(m_Date);
                        }
                        catch
                        {
                            vcontext.Logger.Log("REJECTED: Invalid file date time: {0}", m_Date);
                            Rejected = true;
                        }
                    }
                } 
            }

            if(vcontext.FileValidator != null)
            {
                vcontext.FileValidator(vcontext, this);
            }

            foreach(Perm p in m_perms)
            {
                p.ValidateSettings(vcontext);
            }

            if(vcontext.Phase == ValidatePhase.Two)
            {
                try
                {
                    // Only one leading '/' is removed, so Path.Combine does not treat the path as
                    // rooted, and the shortened path is stored, so a later Save writes it without
                    // the slash. A null path, already rejected in phase one, throws here and is
                    // caught below.
                    if(m_Path.StartsWith("/") == true)
                    {
                        m_Path = m_Path.Substring(1);
                    }

                    // The base is ExpandPath, or the current directory when ExpandPath is null or
                    // empty. GetFullPath resolves "." and ".." segments, so the check sees the
                    // real target: base "/pkg" with "../etc/x" gives "/etc/x", which is rejected.
                    string basePath = System.IO.Path.GetFullPath(string.IsNullOrEmpty(vcontext.ExpandPath) ? "." : vcontext.ExpandPath);
                    string fullPath = System.IO.Path.GetFullPath(System.IO.Path.Combine(basePath, m_Path));

                    if(IsInsideFolder(basePath, fullPath) == true)
                    {
                        m_File = new System.IO.FileInfo(fullPath);
                    }
                    else
                    {
                        vcontext.Logger.Log("REJECTED: File path '{0}' is outside the package folder.", m_Path);
                        Rejected = true;
                    }
                }
                catch
                {
                    vcontext.Logger.Log("REJECTED: Invalid file path or bad data: {0}", m_Path);
                    Rejected = true;
                }

                // This runs even after a rejection above. With m_File still null, the same path is
                // also logged as missing.
                if(m_File == null || m_File.Exists != true)
                {
                    vcontext.Logger.Log("REJECTED: File '{0}' does not exist.", m_Path);
                    Rejected = true;
                }

                Validated = true;
            }
        }

        /// <summary>
        /// The separator is appended so that a base "/pkg" does not match "/pkg2/x". The comparison
        /// is ordinal and ignores case.
        /// </summary>
        private static bool IsInsideFolder(string basePath, string fullPath)
        {
            string sep = System.IO.Path.DirectorySeparatorChar.ToString();
            string root = basePath.EndsWith(sep) ? basePath : basePath + sep;

            return fullPath.StartsWith(root, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Path is always written, and Date only when set; in WFT mode, phase one leaves Date null
        /// when FileDate is unset. Permissions follow the attributes.
        /// </summary>
        public override void Save(XmlTextWriter writer)
        {
            writer.WriteStartElement("File");

            writer.WriteAttributeString("Path", m_Path);

            if(m_Date != null)
            {
                writer.WriteAttributeString("Date", m_Date);
            }

            foreach(Perm p in m_perms)
            {
                p.Save(writer);
            }

            writer.WriteEndElement();
        }
    }

    /// <summary>
    /// The shared base of TopFolder and SubFolder, so that User.DefaultFolder and QueryPathOfFolder
    /// can take either.
    /// </summary>
    public abstract class Folder : IdentityNode
    {
        public Folder(ServerSummary summ) : base(summ)
        {
        }
    }
}
