/*
 * Holds the state of one open file or directory listing: path strings, a set of mode bits, the
 * stream used for reads and writes, and a cursor into the listing. Open sends directory handles to
 * OpenDirectory. For file handles it uses OpenFile when the protocol version is 4 or lower, and
 * OpenFileExtended above that. It also stores the version that FillEntries later passes to
 * FileHelpers.ApplyMetadata. Read and Write act only while Stream is set, and Close clears it.
 * Open and FillEntries build paths from DirectoryPath rather than FullPath, so SetDirectoryPath
 * must be called before either of them.
 */
using System;


namespace App.Cryptography
{
    internal sealed class FileHandle
    {
        /// <summary>
        /// These bits belong to Flags and are separate from the FileHelpers open-flag values.
        /// OpenFile maps FileHelpers.READ and WRITE onto the read and write bits here.
        /// </summary>
        private const int FLAG_READ = 0x0001;
        private const int FLAG_WRITE = 0x0002;
        private const int FLAG_DIRECTORY = 0x0004;
        /// <summary>
        /// MarkDeleted sets this bit and nothing in this class clears it. Once it is set, Open
        /// returns 0 without opening anything, and FillEntries returns true after copying the next
        /// name but without filling attributes.
        /// </summary>
        private const int FLAG_DELETED = 0x0080;

        public string Name;
        public string FullPath;       //file path
        public string DirectoryPath;
        /// <summary>
        /// Holds only the FLAG_ bits above. The constructor sets the directory bit and OpenFile ORs
        /// in the read and write bits.
        /// </summary>
        public int Flags;             //open flags
        public FileStream Stream;          //file object
        public string[] Entries;    //directory listing
        /// <summary>
        /// OpenDirectory resets this cursor to 0, and FillEntries advances it once for each entry
        /// it consumes.
        /// </summary>
        public int EntryIndex;        //index for directory listing
        /// <summary>
        /// Open assigns this. If FillEntries runs before Open, it passes the default 0 on to
        /// ApplyMetadata.
        /// </summary>
        private int protocolVersion;             //version of the protocol
        private SftpFileAttributes info;        //file attributes
        /// <summary>
        /// OpenFile sets this when APPEND is requested. It makes Write discard the offset the
        /// caller gave.
        /// </summary>
        private bool append = false; //true if APPEND flag was specified

        /// <summary>
        /// Only a directory handle starts with a flag set. Name and DirectoryPath stay null until
        /// their setters run.
        /// </summary>
        public FileHandle(string path, bool isDirectory)
        {
            if (isDirectory) Flags = FLAG_DIRECTORY;
            FullPath = path;
        }

        public string GetName()
        {
            return Name;
        }

        public void SetName(string name)
        {
            Name = name;
        }

        public string GetFullPath()
        {
            return FullPath;
        }

        public string GetDirectoryPath()
        {
            return DirectoryPath;
        }

        public void SetDirectoryPath(string path)
        {
            DirectoryPath = path;
        }

        public void SetEntries(string[] entries)
        {
            Entries = entries;
        }

        public void SetInfo(SftpFileAttributes attributes)
        {
            info = attributes;
        }

        public SftpFileAttributes GetInfo()
        {
            return info;
        }

        public bool IsDeleted()
        {
            return ((Flags & FLAG_DELETED) != 0);
        }

        public void MarkDeleted()
        {
            Flags |= FLAG_DELETED;
        }

        /// <summary>
        /// Returns true when FLAG_DIRECTORY is set. Open and FillEntries rely on this result to
        /// take the listing path.
        /// </summary>
        public bool IsRegularFile()
        {
            return ((Flags & FLAG_DIRECTORY) != 0);
        }

        public bool CanRead()
        {
            return ((Flags & FLAG_READ) != 0);
        }

        public bool CanWrite()
        {
            return ((Flags & FLAG_WRITE) != 0);
        }

        public bool IsClosed()
        {
            return Stream == null;
        }

        /// <summary>
        /// Returns 0 on success or an FX_ status code. A deleted handle returns 0 without opening.
        /// For file handles with version 5 or above, OpenFileExtended throws SshException instead
        /// of returning.
        /// </summary>
        public int Open(int access, int flags, SftpFileAttributes attributes, int version)
        {
            // The version is stored before the deleted check, so FillEntries sees it even when
            // Open opens nothing.
            protocolVersion = version;
            LocalFileInfo file;
            if (this.IsDeleted())
            {
                return 0;
            }
            else
            {
                // The same LocalFileInfo, built from DirectoryPath, serves both the directory and
                // the file branch.
                file = new LocalFileInfo(GetDirectoryPath());
                if (this.IsRegularFile())
                {
                    return OpenDirectory(file, flags);
                }
                else if (version <= 4)
                {
                    return OpenFile(file, flags, attributes);
                }
                else
                {
                    return OpenFileExtended(file, access, flags, attributes);
                }
            }
        }

        /// <summary>
        /// Returns 0 on a closed handle, or when offset is not below Stream.s(). Otherwise the
        /// count comes from Stream.F after positioning at offset.
        /// </summary>
        public int Read(byte[] buffer, long offset)
        {
            if (Stream == null) return 0;
            if (offset >= Stream.s()) return 0;
            Stream.v(offset);
            return Stream.F(buffer);
        }

        /// <summary>
        /// Does nothing on a closed handle. When offset passes Stream.s(), Stream.j is called with
        /// offset first. With append set, the caller's offset is replaced by Stream.s() before
        /// positioning.
        /// </summary>
        public void Write(byte[] data, long offset)
        {
            if (Stream == null) return;
            if (offset > Stream.s())
            {
                Stream.j(offset);
            }
            if (append)
            {
                offset = Stream.s();
            }
            Stream.v(offset);
            Stream.y(data);
        }

        /// <summary>
        /// Returns one listing entry per call. The name goes into name[0] and the metadata into the
        /// caller's attributes. True means a new entry was produced; false means the listing is
        /// exhausted, was never loaded, or this is not a directory handle.
        /// </summary>
        public bool FillEntries(string[] name, SftpFileAttributes attributes, bool resolveOwner)
        {
            LocalFileInfo file;
            if (this.IsRegularFile() && Entries != null)
            {
                while (EntryIndex < Entries.Length)
                {
                    // The index moves forward before any check, so an entry that ApplyMetadata
                    // rejects is skipped for good, and one call may consume several entries.
                    name[0] = Entries[EntryIndex++];
                    if (this.IsDeleted())
                    {
                        return true;
                    }
                    // Joins DirectoryPath with the bare name that OpenDirectory stored.
                    file = new LocalFileInfo(DirectoryPath, name[0]);
                    if (FileHelpers.ApplyMetadata(file, attributes, protocolVersion, resolveOwner))
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// An IOException from Stream.P is ignored so that Stream is still cleared. A second call
        /// does nothing.
        /// </summary>
        public void Close()
        {
            if (Stream != null)
            {
                try
                {
                    Stream.P();
                }
                catch (System.IO.IOException)
                {
                }
                Stream = null;
            }
        }

        /// <summary>
        /// Maps FileHelpers open flags onto this handle's bits and onto a mode string. The READ and
        /// WRITE bits are ORed into Flags before the existence checks, so a failed open still
        /// leaves them set. Without CREAT, a missing file returns FX_NO_SUCH_FILE.
        /// </summary>
        private int OpenFile(LocalFileInfo file, int flags, SftpFileAttributes attributes)
        {
            // Every mode starts with "r". For example, flags READ|WRITE (3) give "rw" and set both
            // FLAG_READ and FLAG_WRITE.
            string mode = "r";
            if ((flags & FileHelpers.READ) != 0)
            {
                Flags |= FLAG_READ;
            }
            if ((flags & FileHelpers.WRITE) != 0)
            {
                mode += "w";
                Flags |= FLAG_WRITE;
            }
            if ((flags & FileHelpers.CREAT) == 0)
            {
                if (!file.s())
                {
                    return FileHelpers.FX_NO_SUCH_FILE;
                }
            }
            // The EXCL test runs before TRUNC is applied, so TRUNC with EXCL on an existing file
            // returns FX_FILE_ALREADY_EXISTS and leaves the file untouched.
            if ((flags & FileHelpers.EXCL) != 0)
            {
                if (file.s())
                {
                    return FileHelpers.FX_FILE_ALREADY_EXISTS;
                }
            }
            // TRUNC calls file.A() only when file.s() holds.
            if ((flags & FileHelpers.TRUNC) != 0)
            {
                if (file.s())
                {
                    file.A();
                }
            }
            if ((flags & FileHelpers.APPEND) != 0)
            {
                append = true;
            }
            // The stream is created only after every status check has passed, and 0 is FX_OK.
            Stream = new FileStream(file, mode);
            return 0;
        }

        private int OpenFileExtended(LocalFileInfo file, int access, int flags, SftpFileAttributes attributes)
        {
            throw new SshException(-1, "Not supported yet");
        }

        /// <summary>
        /// Loads the listing into Entries as bare names and resets the cursor. Returns
        /// FX_NOT_A_DIRECTORY when directory.E() is false, and FX_PERMISSION_DENIED when
        /// directory.u() yields null.
        /// </summary>
        private int OpenDirectory(LocalFileInfo directory, int flags)
        {
            int index;
            ObjectList visible;
            LocalFileInfo entry;
            if (!directory.E())
            {
                return FileHelpers.FX_NOT_A_DIRECTORY;
            }
            EntryIndex = 0;
            Entries = directory.u();
            if (Entries == null)
            {
                return FileHelpers.FX_PERMISSION_DENIED;
            }
            for (index = 0; index < Entries.Length; index++)
                Entries[index] = GetFileName(Entries[index]);
            // When bit 1 of flags is set, entries for which FileHelpers.Exists returns true are
            // dropped. The rest are copied, in their original order, into a new array.
            if ((flags & 1) == 1)
            {
                visible = new ObjectList();
                for (index = 0; index < Entries.Length; index++)
                {
                    // This join uses a backslash between DirectoryPath and the name, unlike
                    // FileHelpers.CombinePath, which uses "/".
                    entry = new LocalFileInfo(GetDirectoryPath() + "\\" + Entries[index]);
                    if (FileHelpers.Exists(entry))
                    {
                        continue;
                    }
                    visible.Add(Entries[index]);
                }
                Entries = new string[visible.m()];
                for (index = 0; index < Entries.Length; index++)
                {
                    Entries[index] = (string)visible.c(index);
                }
            }
            return 0;
        }

        private string GetFileName(string path)
        {
            LocalFileInfo file = new LocalFileInfo(path);
            return file.P();
        }
    }
}
