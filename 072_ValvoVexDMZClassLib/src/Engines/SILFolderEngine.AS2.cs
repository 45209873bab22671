using System.Globalization;

namespace ValvoVex.DMZ.ClassLib
{
    public partial class SILFolderEngine
    {
        /// <summary>Folder type of the folder that holds an organization's AS2 partner folders (the partners' folders are type 28).</summary>
        public const int FTYPE_AS2_ROOT = 128;

        /// <summary>
        /// The ID of the current organization's AS2 folder (/AS2 under its root), made when it is
        /// missing; "0" with the engine error when it cannot be made.
        /// </summary>
        public string FolderCheckAddRootAS2Folder()
        {
            Engine.ClearError();
            string existing = Value("SELECT ID FROM folders WHERE InstID=@i AND FolderType=@t", P("@i", User.InstID, "@t", FTYPE_AS2_ROOT));
            if (existing != string.Empty)
                return existing;
            string root = Globs.objEngine.folderEngine.FolderAddRoot();
            if (root == "0")
                return "0";
            // A folder of the system, made as FolderAddRoot makes the root: no rights of the caller
            // are asked for (the receiver runs for anonymous senders), and the caller owns it.
            int id = int.Parse(FolderNewID(), CultureInfo.InvariantCulture);
            if (!Exec("INSERT INTO folders (ID, InstID, ParentID, Name, Description, FolderPath, FolderType, SystemType, Owner, CreateStamp, LastChangeStamp, LastContentActivityStamp, ParentInheritRights, AllowFileOverwrite, EnforceUniqueFilenames) " +
                      "VALUES (@id, @inst, @p, 'AS2', '', '/AS2', @type, 1, @owner, @now, @now, @now, 0, 1, 0)",
                    P("@id", id, "@inst", User.InstID, "@p", root, "@type", FTYPE_AS2_ROOT, "@owner", User.Username, "@now", Now)))
                return "0";
            return id.ToString(CultureInfo.InvariantCulture);
        }
    }

    public partial class SILOrgEngine
    {
        /// <summary>The default organization of the server (institutions.DefaultInst), or "0" when none is marked.</summary>
        public string InstDefaultID()
        {
            string id = Value("SELECT ID FROM institutions WHERE DefaultInst=1 ORDER BY ID", null);
            return id == string.Empty ? "0" : id;
        }
    }

    public partial class SILFileEngine
    {
        /// <summary>Deletes a file of the folder (an upload that failed half way).</summary>
        public bool FileDelete(string fileId, SILFolder folder, bool audit, bool force)
        {
            return FileDelete(fileId, folder == null ? string.Empty : folder.ID.ToString(CultureInfo.InvariantCulture), string.Empty, audit, force);
        }
    }
}
