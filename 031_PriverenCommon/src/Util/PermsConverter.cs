using System;

namespace Priveren.Common.Util
{
    /// <summary>
    /// Generator for DMZ provisioning data
    /// </summary>
    public class PermsConverter
    {
        public const int DMZNotify = 0x01;
        public const int DMZSubFolders = 0x04;
        public const int DMZRead = 0x100000;
        public const int DMZWrite = 0x200000;
        public const int DMZList = 0x400000;
        public const int DMZDelete = 0x800000;
        public const int DMZAdmin = 0x2000000;

        public static bool IsValidPermStr(string perm)
        {
            String mapping = "RWDLNSEA";
            foreach (char c in perm)
                if (mapping.IndexOf(c) == -1)
                    return false;
            return true;
        }

        /// <summary>
        /// Converts R,W,D,L,N,S permissions from the WS_FTP/CuteFTP format
        /// to the ValvoVex DMZ format.
        /// WS_FTP Perms       DMZ Equivalent
        /// R - Read           Read
        /// W - Write          Write
        /// D - Delete         Delete
        /// L - List           List
        /// N - Notify         Notify
        /// S - Subfolders     Subfolders
        /// E - Exclusive      Subfolders (only for groups)
        /// A - Administrator  Admin
        /// </summary>
        /// <param name="fromperm"></param>
        /// <returns></returns>
        public static int StrPermToDMZ(string fromperm)
        {
            int newperm = 0;

            if (fromperm.IndexOf("A") > -1)
                newperm += DMZAdmin;

            if (fromperm.IndexOf("S") > -1 || fromperm.IndexOf("E") > -1)
                newperm += DMZSubFolders;

            if (fromperm.IndexOf("D") > -1)
                newperm += DMZDelete;

            if (fromperm.IndexOf("L") > -1)
                newperm += DMZList;

            if (fromperm.IndexOf("N") > -1)
                newperm += DMZNotify;

            if (fromperm.IndexOf("R") > -1)
                newperm += DMZRead;

            if (fromperm.IndexOf("W") > -1)
                newperm += DMZWrite;

            return newperm;
        }
    }
}
