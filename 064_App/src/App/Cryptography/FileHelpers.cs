/*
 * Static helpers for the file-transfer layer. They cover status and open-flag constants; path
 * joining, normalizing and confinement under a root; filling attributes from local files; the
 * key=value text form of some attribute fields; byte-pattern replacement for line endings; and
 * builders for outgoing request packets. GetCanonicalPath depends on IsOutsideRoot, which depends
 * on NormalizePath and JoinPath, so any change to separator handling affects all of them.
 * FileHandle uses the open-flag values and ApplyMetadata. Every packet builder starts from
 * CreateHeader and writes its fields after the header.
 */
using System;
using System.Runtime.InteropServices;
using System.IO;

namespace App.Cryptography
{
    internal sealed class FileHelpers
    {
        // Document Version 13 of the Secure File Transfer Protocol
        // http://tools.ietf.org/html/draft-ietf-secsh-filexfer-13

        public const int FX_OK = 0;
        /// <summary>
        /// These values follow the protocol's status numbering, which the peer shares, so they must
        /// not be renumbered. GetErrorMessage maps them to text.
        /// </summary>
        public const int FX_EOF = 1;
        public const int FX_NO_SUCH_FILE = 2;
        public const int FX_PERMISSION_DENIED = 3;
        public const int FX_FAILURE = 4;
        public const int FX_BAD_MESSAGE = 5;
        public const int FX_NO_CONNECTION = 6;
        public const int FX_CONNECTION_LOST = 7;
        public const int FX_OP_UNSUPPORTED = 8;
        public const int FX_INVALID_HANDLE = 9;
        public const int FX_NO_SUCH_PATH = 10;
        public const int FX_FILE_ALREADY_EXISTS = 11;
        public const int FX_WRITE_PROTECT = 12;
        public const int FX_NO_MEDIA = 13;
        public const int FX_NO_SPACE_ON_FILESYSTEM = 14;
        public const int FX_QUOTA_EXCEEDED = 15;
        public const int FX_UNKNOWN_PRINCIPAL = 16;
        public const int FX_LOCK_CONFLICT = 17;
        public const int FX_DIR_NOT_EMPTY = 18;
        public const int FX_NOT_A_DIRECTORY = 19;
        public const int FX_INVALID_FILENAME = 20;
        public const int FX_LINK_LOOP = 21;
        public const int FX_CANNOT_DELETE = 22;
        public const int FX_INVALID_PARAMETER = 23;
        public const int FX_FILE_IS_A_DIRECTORY = 24;
        public const int FX_BYTE_RANGE_LOCK_CONFLICT = 25;
        public const int FX_BYTE_RANGE_LOCK_REFUSED = 26;
        public const int FX_DELETE_PENDING = 27;
        public const int FX_FILE_CORRUPT = 28;
        public const int FX_OWNER_INVALID = 29;
        public const int FX_GROUP_INVALID = 30;
        public const int FX_BYTE_RANGE_NOT_LOCKED = 31;

        /* packet types */
        public const int FXP_INIT = 1;
        /// <summary>
        /// Only these packet types are named here. CreateFileRecord passes type 3 to CreateHeader
        /// as a literal.
        /// </summary>
        public const int FXP_READ = 5;
        public const int FXP_WRITE = 6;

        /* open flags */
        public const int READ = 0x00000001;
        /// <summary>
        /// The flags are distinct bits combined with |. OpenFile tests each one separately, and
        /// CreateFileRecord builds version 4 and lower flag values from these same bits.
        /// </summary>
        public const int WRITE = 0x00000002;
        public const int APPEND = 0x00000004;
        public const int CREAT = 0x00000008;
        public const int TRUNC = 0x00000010;
        public const int EXCL = 0x00000020;

        /* File type */
        public const int TYPE_REGULAR = 1;
        /// <summary>
        /// ApplyMetadata and CreateFileRecord pass these values to SetFileType.
        /// </summary>
        public const int TYPE_DIR = 2;

        public static bool Exists(LocalFileInfo file)
        {
            return file.r();
        }

        /// <summary>
        /// Resolves path under root and throws SshException 2001 if the result leaves it. A rooted
        /// path is first passed through ByteBufferHelper.m(result, 1) before joining. A root ending
        /// in ":", such as "C:", becomes "C:/". An IOException from file.v() is also turned into
        /// SshException 2001, and the original message is placed in the text.
        /// </summary>
        public static string GetCanonicalPath(string root, string path)
        {
            string result = path;
            LocalFileInfo file;
            if (IsRooted(result)) result = ByteBufferHelper.m(result, 1);
            if (root.EndsWith(":")) root += "/";
            file = new LocalFileInfo(root, result);         
            try
            {
                result = file.v();
            }
            catch (IOException ex)
            {
                string message = "Could not get canonical path for\"" + path + "\": " + SshException.Q(ex);
                throw new SshException(2001, message);
            }
            // The check runs on the value file.v() returned, not on the joined text.
            if (IsOutsideRoot(result, root))
            {
                string message = "Specified path is invalid (\"" + path + "\")";
                throw new SshException(2001, message);
            }
            return result;
        }

        /// <summary>
        /// Returns false only when path equals root, or lies below it, after both have been
        /// normalized. The length test runs first, on the raw strings, so a path shorter than root
        /// is outside before any normalizing.
        /// </summary>
        public static bool IsOutsideRoot(string path, string root)
        {
            if (path.Length < root.Length)
            {
                return true;
            }
            // Comparison ignores case only where the file system does (Windows, "\\" separators),
            // since elsewhere "/Data" and "/data" are different folders; it ignores "." and "..",
            // with both sides normalized to "/" separators.
            bool ignoreCase = System.IO.Path.DirectorySeparatorChar == '\\';
            path = NormalizePath(ignoreCase ? path.ToLower() : path);
            root = NormalizePath(ignoreCase ? root.ToLower() : root);
            if (path.Equals(root))
            {
                return false;
            }
            // The added slash stops a sibling that merely shares a prefix from counting as inside.
            // For root "/srv/data", "/srv/data2/x" fails the test against "/srv/data/", while
            // "/srv/data/x" passes.
            if (!root.EndsWith("/"))
            {
                root += "/";
            }
            return !path.StartsWith(root);
        }

        /// <summary>
        /// Either separator counts, so "\\dir" is rooted on every platform. A drive path such as
        /// "C:/x" is not rooted.
        /// </summary>
        public static bool IsRooted(string path)
        {
            return path.StartsWith("/") || path.StartsWith("\\");
        }

        public static bool IsDirectory(string path)
        {
            LocalFileInfo file = new LocalFileInfo(path);
            return file.s() && file.E();
        }

        /* Joins two file paths together, in a way that works for both UNIX and Windows paths. 
           If requested, the path can be forcibly relocated below its basePath by removing its leading separator. */
        internal static string CombinePath(string basePath, string path, bool relocate)
        {
            if (IsRooted(path)) 
            {
                if (relocate) 
                    path = ByteBufferHelper.m(path, 1); 
                else 
                    return path;
            }
            // The join always inserts "/", whatever separators basePath already uses.
            if (basePath.EndsWith("/") || basePath.EndsWith("\\")) basePath = ByteBufferHelper.C(basePath, 0, basePath.Length - 1);          
            return basePath + "/" + path;
        }

        /* Joins two file paths together. */
        internal static string CombinePaths(string basePath, string[] paths)
        {
            // Every part is relocated, so a rooted part such as "/b" still ends up below the path
            // built so far. An empty array returns basePath unchanged.
            for (int index = 0; index < paths.Length; index++)
                basePath = CombinePath(basePath, paths[index], true);
            return basePath;
        }

        /* Returns a normalized file path (without . or ..) */
        internal static string NormalizePath(string path)
        {
            string[] parts = ByteBufferHelper.W(path, "/\\", false, false);
            for (int index = 0; index < parts.Length; index++)
            {
                if (parts[index].Equals("."))
                    parts[index] = null;
                else if (parts[index].Equals(".."))
                {
                    parts[index] = null;
                    // ".." clears the nearest earlier kept part too; with none it is just dropped, so the
                    // path cannot rise above its start. For "a/./b/../c" the kept parts are a and
                    // c, giving "/a/c".
                    for (int back = index - 1; back >= 0; back--)
                        if (parts[back] != null) { parts[back] = null; break; }
                }
            }
            // JoinPath rebuilds the path from the parts, so the result always starts with "/". A
            // path made only of "." and ".." parts gives "/".
            return JoinPath(parts);
        }

        /* Joins the elements of an array of path strings that possibly contain nulls */
        internal static string JoinPath(string[] parts)
        {
            // Null entries, as NormalizePath leaves them, are skipped, and each kept part is
            // preceded by "/". When nothing was added (builder.t() is 0), the result is "/".
            AsnWriter builder = new AsnWriter();
            for (int index = 0; index < parts.Length; index++)
            {
                if (parts[index] != null)
                { builder.z("/"); builder.z(parts[index]); }
            }
            if (builder.t() == 0)
                return "/";
            else return builder.X();
        }

        /// <summary>
        /// Picks the pattern in this order: a non-empty format, then a non-empty defaultFormat,
        /// then a built-in one. The built-in pattern shows the year when date.Uw() is below
        /// now.Uw(), and the time of day otherwise. format must not be null because its Length is
        /// read first; defaultFormat may be null.
        /// </summary>
        internal static string FormatDate(long time, string format, string defaultFormat)
        {
            DateFormatter now = new DateFormatter();
            DateFormatter date = new DateFormatter(time);
            if (format.Length > 0)
            {
                return date.W(format);
            }
            else if (defaultFormat != null && defaultFormat.Length > 0)
            {
                return date.W(defaultFormat);
            }
            else if (date.Uw() < now.Uw())
            {
                return date.W("MMM dd  yyyy");
            }
            else
            {
                return date.W("MMM dd HH:mm");
            }
        }

        /// <summary>
        /// This is the path-string form of ApplyMetadata, with the same return value.
        /// </summary>
        internal static bool ApplyAttributes(string path, SftpFileAttributes attributes, int version, bool resolveOwner)
        {
            return ApplyMetadata(new LocalFileInfo(path), attributes, version, resolveOwner);
        }

        /// <summary>
        /// Hashes up to length bytes starting at offset, reading chunks of at most 4096. If the
        /// reads stop with bytes still owed, input.k() still runs and then SshException 305 is
        /// thrown.
        /// </summary>
        internal static byte[] ComputeHash(string path, long offset, long length, string algorithm) /* throws SshException */
        {
            Hasher hasher = new Hasher(algorithm);
            FileReadStream input = new FileReadStream(path);
            byte[] buffer = new byte[4096];
            int count = 0;
            input.Ug(offset);
            // The requested count shrinks as length falls, so the last read asks only for the
            // remainder. For length 10000, when every read returns all it asked for, the requests
            // are 4096, 4096, then 1808.
            while ((count = input.h(buffer, 0, (int)Math.Min(length, 4096))) > 0)
            {
                hasher.t(buffer, 0, count);
                length -= count;
            }
            input.k();
            if (length > 0) throw new SshException(305, "Failed to calculator hash.");
            return hasher.A();
        }

        /// <summary>
        /// Fills attributes from a local file and returns false only when file.s() is false.
        /// Directories start from permission value 493 and files from 420; a file has 128 cleared
        /// when file.k() is false. For version 3 and below, 16384 is added for directories and
        /// 32768 for files. For example, a file at version 3 with k() false gives 420 &amp; ~128 =
        /// 292, then 292 | 32768 = 33060.
        /// </summary>
        internal static bool ApplyMetadata(LocalFileInfo file, SftpFileAttributes attributes, int version, bool resolveOwner)
        {
            int permissions;
            long modified;
            int fraction;
            System.Security.AccessControl.FileSecurity security;
            System.Security.Principal.SecurityIdentifier owner;
            string ownerName;
            System.Security.Principal.SecurityIdentifier group;
            string groupName;
            if (!file.s()) return false;
            permissions = 0;
            if (file.E())
            {
                attributes.SetFileType(TYPE_DIR);
                permissions = 493;
                if (version <= 3)
                    permissions |= 16384;
            }
            else
            {
                attributes.SetFileType(TYPE_REGULAR);
                permissions = 420;
                if (!file.k())
                    permissions &= ~128;
                if (version <= 3)
                    permissions |= 32768;
                // Only regular files receive an access time, taken from file.j().
                attributes.SetAccessTime(file.j());
            }
            attributes.SetPermissions(permissions);
            modified = file.N();
            // fraction is modified modulo 1000, scaled by 1000000. For modified 1700000123456 it
            // is 456000000. The setters below store modified and fraction in pairs, and
            // SetModificationTime reads the allocated size and hard link count back.
            fraction = (int)((modified % 1000) * 1000000);
            attributes.SetAllocatedSize(modified);
            attributes.SetHardLinkCount(fraction);
            attributes.SetChangeTime(modified);
            attributes.SetGid(fraction);
            attributes.SetSize(modified);
            attributes.SetUid(fraction);
            // Owner and group are looked up only when resolveOwner is set and IEngineBase.p() is
            // false. Any exception here leaves the names unset, and the method still returns true.
            if (resolveOwner && !IEngineBase.p())
            {
                try
                {
                    security = File.GetAccessControl(file.f());
                    owner = (System.Security.Principal.SecurityIdentifier)security.GetOwner(typeof(System.Security.Principal.SecurityIdentifier));
                    ownerName = owner.Translate(typeof(System.Security.Principal.NTAccount)).ToString();
                    // Only the text after the first backslash is kept, so "DOMAIN\\name" becomes
                    // "name". A name without a backslash stays whole.
                    if (ownerName.Contains("\\")) ownerName = ownerName.Substring(ownerName.IndexOf("\\") + 1);
                    group = (System.Security.Principal.SecurityIdentifier)security.GetGroup(typeof(System.Security.Principal.SecurityIdentifier));
                    groupName = group.Translate(typeof(System.Security.Principal.NTAccount)).ToString();
                    if (groupName.Contains("\\")) groupName = groupName.Substring(groupName.IndexOf("\\") + 1);
                    attributes.SetOwnerName(ownerName);
                    attributes.SetGroupName(groupName);
                }
                catch (Exception)
                { }
            }
            return true;
        }

        /// <summary>
        /// Rebuilds the value passed to file.F from the allocated size plus the hard link count
        /// divided by 1000000. With 1000 and 456000000 the result is 1000 + 456 = 1456.
        /// </summary>
        public static void SetModificationTime(string path, SftpFileAttributes attributes)
        {
            LocalFileInfo file = new LocalFileInfo(path);
            long time = attributes.GetAllocatedSize() + (attributes.GetHardLinkCount() / 1000000);
            file.F(time);
        }

        /// <summary>
        /// Splits text on ";" and, for each key that setting.v matches, calls the same setter that
        /// pairs with the getter SerializeAttributes uses for that key. Unknown keys are ignored,
        /// and a repeated key is simply applied again.
        /// </summary>
        public static void ParseAttributes(SftpFileAttributes attributes, string text)
        {
            string[] pairs = ByteBufferHelper.W(text, ";", true, false);
            for (int index = 0; index < pairs.Length; index++)
            {
                SettingReader setting = new SettingReader(pairs[index]);
                if (setting.v("MIMEType"))
                    attributes.SetExtensionName(setting.e());
                else if (setting.v("AllocationSize"))
                    attributes.SetCreationTime(setting.x());
                else if (setting.v("ATimeNS"))
                    attributes.SetUid(setting.K());
                else if (setting.v("MTimeNS"))
                    attributes.SetHardLinkCount(setting.K());
                else if (setting.v("CreateTimeNS"))
                    attributes.SetGid(setting.K());
                else if (setting.v("TextHint"))
                    attributes.SetExtension(setting.K());
                else if (setting.v("LinkCount"))
                    attributes.SetExtensionCount(setting.K());
                else if (setting.v("UntranslatedName"))
                    attributes.SetExtensionValue(setting.e());
           }
        }

        /// <summary>
        /// Writes all eight keys in a fixed order as key=value pairs joined by ";", with nothing
        /// after the last value. ParseAttributes accepts this form.
        /// </summary>
        public static string SerializeAttributes(SftpFileAttributes attributes)
        {
            AsnWriter builder = new AsnWriter();
            builder.z("MIMEType").z("=").z(attributes.GetExtensionName()).z(";");
            builder.z("AllocationSize").z("=").z(attributes.GetCreationTime()).z(";");
            builder.z("ATimeNS").z("=").z(attributes.GetUid()).z(";");
            builder.z("MTimeNS").z("=").z(attributes.GetHardLinkCount()).z(";");
            builder.z("CreateTimeNS").z("=").z(attributes.GetGid()).z(";");
            builder.z("TextHint").z("=").z(attributes.GetExtension()).z(";");
            builder.z("LinkCount").z("=").z(attributes.GetExtensionCount()).z(";");
            builder.z("UntranslatedName").z("=").z(attributes.GetExtensionValue());
            return builder.X();
        }

        /// <summary>
        /// FX_FAILURE has no case of its own, so it falls to "Server error." just like any unknown
        /// code. The two byte-range lock codes share one message.
        /// </summary>
        public static string GetErrorMessage(int code)
        {
            switch (code)
            {
                case FX_OK:
                    return "OK";
                case FX_EOF:
                    return "End of file reached.";
                case FX_NO_SUCH_FILE:
                    return "File does not exist.";
                case FX_PERMISSION_DENIED:
                    return "Permission denied.";
                case FX_BAD_MESSAGE:
                    return "Bad message received.";                    
                case FX_NO_CONNECTION:
                    return "No connection.";
                case FX_CONNECTION_LOST:
                    return "Connection lost";
                case FX_OP_UNSUPPORTED:
                    return "Operation not supported.";
                case FX_INVALID_HANDLE:
                    return "The handle value was invalid.";
                case FX_NO_SUCH_PATH:
                    return "The file path does not exist or is invalid.";
                case FX_FILE_ALREADY_EXISTS:
                    return "File already exists.";
                case FX_WRITE_PROTECT:
                    return "The file is on read-only media, or the media is write protected.";
                case FX_NO_MEDIA:
                    return "The requested operation cannot be completed because there is no" +
                            "media available in the drive.";
                case FX_NO_SPACE_ON_FILESYSTEM:
                    return "Out of space.";
                case FX_QUOTA_EXCEEDED:
                    return "Quota exceeded.";
                case FX_UNKNOWN_PRINCIPAL:
                    return "The principal specified is unknown.";
                case FX_LOCK_CONFLICT:
                    return "The file could not be opened because it is locked by another process.";
                case FX_DIR_NOT_EMPTY:
                    return "The directory is not empty.";
                case FX_NOT_A_DIRECTORY:
                    return "The specified file is not a directory.";
                case FX_INVALID_FILENAME:
                    return "The filename is not valid.";
                case FX_LINK_LOOP:
                    return "Too many symbolic links.";
                case FX_CANNOT_DELETE:
                    return "The file cannot be deleted.";
                case FX_INVALID_PARAMETER:
                    return "One of the parameters was invalid.";
                case FX_FILE_IS_A_DIRECTORY:
                    return "The specified file is a directory.";
                case FX_BYTE_RANGE_LOCK_CONFLICT:
                case FX_BYTE_RANGE_LOCK_REFUSED:
                    return "The byte range could not be locked.";
                case FX_DELETE_PENDING:
                    return "An operation was attempted on a file for which a delete operation " +
                            "is pending.";
                case FX_FILE_CORRUPT:
                    return "File is corrupt.";
                case FX_OWNER_INVALID:
                    return "The specified owner is not valid.";
                case FX_GROUP_INVALID:
                    return "The specified group is not valid.";
                case FX_BYTE_RANGE_NOT_LOCKED:
                    return "The byte range lock could not be obtained.";
                default:
                    return "Server error.";
            }
        }

        /// <summary>
        /// Changes only the exact string "\\", and only in unix style. Any other path, even one
        /// containing backslashes, is returned as is.
        /// </summary>
        public static string NormalizeSeparator(bool unixStyle, string path)
        {
            if (unixStyle && path.Equals("\\"))
                return "/";
            else
                return path;
        }

        /// <summary>
        /// In unix style, null inputs become empty and a path starting with "/" is returned
        /// unchanged. A "/" is inserted only when basePath is non-empty and lacks one, so "home"
        /// and "f.txt" give "home/f.txt", and "" and "f.txt" give "f.txt". Otherwise ThreadHelper.h
        /// combines the two, and every backslash is replaced by KexAlgorithms.bca.
        /// </summary>
        public static string CombineRelative(bool unixStyle, string basePath, string path)
        {
            string combined;
            if (unixStyle)
            {
                if (basePath == null) basePath = "";
                if (path == null) path = "";
                if (path.StartsWith("/")) return path;
                if (basePath.Length > 0 && !basePath.EndsWith("/")) basePath += "/";
                return basePath + path;

            }
            else
            {
                combined = ThreadHelper.h(basePath, path);
                return combined.Replace("\\", KexAlgorithms.bca);
            }
        }

        /// <summary>
        /// Returns false when either array is null or empty, so line-ending conversion is skipped
        /// unless both endings are given. Otherwise the result is the negation of
        /// ByteBufferHelper.n.
        /// </summary>
        public static bool HasDifferentBytes(byte[] first, byte[] second)
        {
            return first != null && first.Length > 0 && second != null && second.Length > 0 && !ByteBufferHelper.n(first, second);
        }

        /// <summary>
        /// Scans data from left to right. At each match it passes replacement to output.Ui and
        /// moves past the whole pattern; otherwise it passes one byte to output.J and moves by one.
        /// Matches never overlap: "aaa" with pattern "aa" yields one replacement and then the final
        /// "a".
        /// </summary>
        public static void ReplaceAllBytes(DataStream output, byte[] data, byte[] pattern, byte[] replacement)
        {
            for (int position = 0; position < data.Length; )
            {
                bool match = true;
                // A pattern that would run past the end of data counts as no match, so the final
                // bytes go out one at a time.
                if (position + pattern.Length > data.Length)
                {
                    match = false;
                }
                else
                {
                    for (int index = 0; index < pattern.Length; index++)
                    {
                        match = (data[position + index] == pattern[index]);
                        if (!match) break;
                    }
                }
                if (match)
                {
                    output.Ui(replacement);
                    position += pattern.Length;
                }
                else
                {
                    output.J(data, position, 1);
                    position++;
                }
            }
        }

        /// <summary>
        /// Uses the same scan as ReplaceAllBytes but stops at length, passing each output byte to
        /// buffer.y. growth records the size change, so the result holds length + growth bytes.
        /// With a two-byte pattern and a one-byte replacement, 10 bytes containing two matches give
        /// an 8-byte result.
        /// </summary>
        public static byte[] ReplaceBytes(byte[] data, byte[] pattern, byte[] replacement, int length)
        {
            HashCalculator buffer = new HashCalculator();
            int position = 0;
            int growth = 0;
            while (position < length)
            {
                bool match = true;
                if (position + pattern.Length > data.Length)
                {
                    match = false;
                }
                else
                {
                    for (int index = 0; index < pattern.Length; index++)
                    {
                        match = (data[position + index] == pattern[index]);
                        if (!match) break;
                    }
                }
                if (match)
                {
                    for (int index = 0; index < replacement.Length; index++)
                        buffer.y(replacement[index]);
                    growth += (replacement.Length - pattern.Length);
                    position += pattern.Length;
                }
                else
                {
                    buffer.y(data[position]);
                    position++;
                }
            }
            // The result is sized from length and growth, then filled from buffer.j().
            byte[] result = new byte[length + growth];
            ArrayHelper.N(buffer.j(), 0, result, 0, result.Length);
            return result;
        }

        /// <summary>
        /// Keeps queue in ascending order of packet.j(1). A packet goes straight to the end when
        /// the queue is empty, when its value is 2, or when the last packet's value is not above
        /// its own. For queue values [1,3,3] and a new 2, the scan passes the 3 at index 1, stops
        /// at the 1 at index 0, and the packet lands at index 1.
        /// </summary>
        public static void InsertSorted(SftpPacket packet, ObjectList queue)
        {
            if (queue.m() == 0)
            {
                queue.Add(packet);
                return ;
            }
            int priority = packet.j(1);
            if (priority == 2)
            {
                queue.Add(packet);
                return ;
            }
            SftpPacket last = (SftpPacket)queue.u();
            if (last.j(1) <= priority)
            {
                queue.Add(packet);
            }
            else
            {
                // Otherwise the packet is placed after the last queued packet of lower or equal
                // priority, so equal priorities keep arrival order; with none such it goes to the front.
                for (int index = queue.m() - 2; index >= 0; index--)
                {
                    SftpPacket current = (SftpPacket)queue.c(index);
                    if (current.j(1) <= priority)
                    {
                        queue.o(packet, index + 1);
                        return ;
                    }
                }
                queue.o(packet, 0);
            }
        }

        /// <summary>
        /// Every request built here begins with this header: a zero length field, the type byte,
        /// and, for any type other than FXP_INIT, a zero id field. The FXP_INIT header is therefore
        /// one field shorter.
        /// </summary>
        public static SftpPacket CreateHeader(byte type)
        {
            SftpPacket packet = new SftpPacket();
            packet.vq(0); // packet length (placeholder)
            packet.k(type);
            if (type != FXP_INIT)
            {
                packet.vq(0); // packet id (placeholder)
            }
            return packet;
        }

        /// <summary>
        /// Builds an open request (type 3). The path is combined with basePath unless it already
        /// starts with root as returned by NormalizeSeparator, then written with encoding.
        /// operation chooses the access value, written only for version 5 and above, and the flags
        /// value. Case 15, or any operation not listed, writes no access value; an unlisted
        /// operation also leaves flags at 0.
        /// </summary>
        public static SftpPacket CreateFileRecord(string basePath, string path, int operation, long offset, int version, int transferMode, bool overwrite, bool unixStyle, string root, string encoding)
        {
            string fullPath = path;

            if (!fullPath.StartsWith(NormalizeSeparator(unixStyle, root)))
            {
                fullPath = CombineRelative(unixStyle, basePath, path);
            }
            SftpPacket packet = CreateHeader((byte)3);
            packet.D(fullPath, encoding);
            int flags = 0;
            switch (operation)
            {
                case 3:
                case 17:
                    if (version >= 5)
                    {
                        packet.vq(129);
                    }
                    if (version <= 4)
                    {
                        // For version 4 and below, 1 is the READ bit defined in this class.
                        flags = 1;
                    }
                    else
                    {
                        flags = 2;
                    }
                    break;
                case 12:
                    if (version >= 5)
                    {
                        int access = 258;
                        packet.vq(access);
                        flags = 2;
                    }
                    else
                    {
                        flags = 2;
                    }
                    break;
                case 4:
                case 14:
                case 18:
                    
                    if (version >= 5)
                    {
                        int access = 258;
                        // Resuming at a nonzero offset adds 4, giving 258 | 4 = 262, the same
                        // access value that case 5 writes.
                        if (offset > 0) access |= 4;
                        packet.vq(access);
                    }
                    // For version 4 and below, offset 0 with overwrite gives 2|8|16 = 26 (WRITE,
                    // CREAT, TRUNC). Without overwrite it gives 2|8|32 = 42 (WRITE, CREAT, EXCL).
                    // A nonzero offset leaves only WRITE (2).
                    if (version <= 4)
                    {
                        flags = 2;
                        if (offset == 0)
                        {
                            flags |= 8;
                            if (overwrite)
                            {
                                flags |= 16;
                            }
                            else
                            {
                                flags |= 32;
                            }
                        }
                    }
                    else
                    {
                        if (offset > 0)
                        {
                            flags = 2;
                        }
                        else if (overwrite)
                        {
                            flags = 1;
                        }
                        else
                        {
                            flags = 0;
                        }
                    }
                    break;
                case 5:
                    if (version >= 5)
                    {
                        packet.vq(262);
                    }
                    if (version <= 4)
                    {
                        // 14 is WRITE|APPEND|CREAT, that is 2|4|8.
                        flags = 14;
                    }
                    else
                    {
                        flags = 11;
                    }
                    break;
                case 15:
                    flags = 1;
                    break;
            }
            // Text mode (transferMode 1) adds one more bit from version 4 on: 64 at version 4 and
            // 32 above it. Versions below 4 add nothing.
            if (transferMode == 1 && version >= 4)
            {
                if (version == 4)
                {
                    flags |= 64;
                }
                else
                {
                    flags |= 32;
                }
            }
            packet.vq(flags);
            // The trailing attributes block carries only the regular file type, with no flag bits.
            SftpFileAttributes attributes = new SftpFileAttributes();
            attributes.SetFileType(TYPE_REGULAR);
            attributes.SetFlags(0);
            attributes.WriteAttributes(packet, version);
            return packet;
        }

        public static SftpPacket CreateReadRecord(byte[] handle, long offset, int length)
        {
            // After the header come the handle, the offset and the length, in that order.
            SftpPacket packet = CreateHeader(FXP_READ);
            packet.vi(handle);
            packet.vL(offset);
            packet.vq(length);
            return packet;
        }

        /// <summary>
        /// After the header come the handle and the offset, then the data. In text mode
        /// (transferMode 1), when HasDifferentBytes holds for the two endings, each localEol
        /// sequence is replaced by remoteEol. The converted length is what goes into the packet, so
        /// the byte count sent can differ from length while the offset stays as given.
        /// </summary>
        public static SftpPacket CreateWriteRecord(byte[] handle, long offset, byte[] data, int start, int length, int transferMode, byte[] localEol, byte[] remoteEol)
        {
            SftpPacket packet = CreateHeader(FXP_WRITE);
            packet.vi(handle);
            packet.vL(offset);
            byte[] converted = null;
            if (transferMode == 1 && HasDifferentBytes(localEol, remoteEol))
            {
                // Conversion covers only the length bytes that begin at start.
                byte[] segment = new byte[length];
                ArrayHelper.N(data, start, segment, 0, length);
                converted = ReplaceBytes(segment, localEol, remoteEol, length);
                length = converted.Length;
                packet.R(converted, 0, length);

            }
            else
            {
                packet.R(data, start, length);
                converted = new byte[length];
                ArrayHelper.N(data, start, converted, 0, length);
            }
            return packet;
        }
    }
}
