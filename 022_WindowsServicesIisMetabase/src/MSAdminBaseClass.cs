/*
 * Reads and writes IIS metabase values through the COM IMSAdminBase interface, turning metabase
 * records into .NET values and back. Each call opens the /LM key, issues GetData or SetData with a
 * METADATA_RECORD whose unmanaged buffer this class allocates, then closes the key and frees the
 * buffer in nested finally blocks. Reads first ask for the value with no buffer, then allocate the
 * reported size and ask again. Writes choose the stored type from the .NET type of the value and
 * call SaveData after closing the key.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;
using System.Collections;

namespace Windows.Services.Iis.Metabase {
    /// <summary>
    /// With an IUnknown-based interface, calls are bound by declaration order, so each member here
    /// must stay in the same position as the native interface's vtable entry, whatever its
    /// parameters say.
    /// </summary>
    [ComImport, Guid("70B51430-B6CA-11d0-B9B9-00A0C922E750")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    interface IMSAdminBase {
        void AddKey(IntPtr hMDHandle, [MarshalAs(UnmanagedType.LPWStr)]string pszMDPath);
        void DeleteKey(IntPtr hMDHandle, [MarshalAs(UnmanagedType.LPWStr)]string pszMDPath);
        void DeleteChildKeys(IntPtr hMDHandle, [MarshalAs(UnmanagedType.LPWStr)]string pszMDPath);
        /// <summary>
        /// Declarations without parameters are not called in this class; each one holds its slot so
        /// that later members such as OpenKey, CloseKey and SaveData reach the right vtable
        /// entries.
        /// </summary>
        void EnumKeys();
        void CopyKey(IntPtr hMDSourceHandle, [MarshalAs(UnmanagedType.LPWStr)]string pszMDSourcePath, IntPtr hMDDestHandle, [MarshalAs(UnmanagedType.LPWStr)]string pszMDDestPath, Boolean bMDOverwriteFlag, Boolean bMDCopyFlag);
        void RenameKey(IntPtr hMDHandle, [MarshalAs(UnmanagedType.LPWStr)]string pszMDPath, [MarshalAs(UnmanagedType.LPWStr)]string pszMDNewName);
        void SetData(IntPtr hMDHandle, [MarshalAs(UnmanagedType.LPWStr)]string pszMDPath, ref METADATA_RECORD pmdrMDData);
        /// <summary>
        /// The required length comes back through the out parameter even when the call fails for
        /// lack of buffer space, which the retry in GetMetabaseData relies on.
        /// </summary>
        void GetData(IntPtr hMDHandle, [MarshalAs(UnmanagedType.LPWStr)]string pszMDPath, [MarshalAs(UnmanagedType.Struct)]ref METADATA_RECORD pmdrMDData, out UInt32 pdwMDRequiredDataLen);
        void DeleteData(IntPtr hMDHandle, [MarshalAs(UnmanagedType.LPWStr)]string pszMDPath, UInt32 dwMDIdentifier, UInt32 dwMDDataType);
        void EnumData();
        void GetAllData();
        void DeleteAllData();
        void CopyData();
        void GetDataPaths();
        void OpenKey(IntPtr hMDHandle, [MarshalAs(UnmanagedType.LPWStr)]string pszMDPath, uint dwMDAccessRequested, uint dwMDTimeOut, out IntPtr phMDNewHandle);
        void CloseKey(IntPtr hMDHandle);
        void ChangePermissions(IntPtr hMDHandle, UInt32 dwMDTimeOut, UInt32 dwMDAccessRequested);
        void SaveData();
        void GetHandleInfo();
        void GetSystemChangeNumber();
        void GetDataSetNumber();
        void SetLastChangeTime();
        void GetLastChangeTime();
        void KeyExchangePhase1();
        void KeyExchangePhase2();
        void Backup();
        void Restore();
        void EnumBackups();
        void DeleteBackup();
        void UnmarshalInterface();
        void GetServerGuid();
    }

    /// <summary>
    /// Wraps one IMSAdminBase instance, created in the constructor and shared by both methods; each
    /// method opens and closes its own key handle per call.
    /// </summary>
    [Guid("479ED58D-2833-4078-9401-7535B182B6A8")]
    [ProgId("IIS.MSAdminBase")]
    public class MSAdminBaseClass {
        private const UInt32 METADATA_MAX_NAME_LEN = 256;
        private const UInt32 METADATA_PERMISSION_READ = 1;
        private const UInt32 METADATA_PERMISSION_WRITE = 2;
        private const UInt32 METADATA_MASTER_ROOT_HANDLE = 0;
        /// <summary>
        /// Set once in the constructor and used for every OpenKey, GetData, SetData, CloseKey and
        /// SaveData call.
        /// </summary>
        private IMSAdminBase adminBaseInterface;

        public MSAdminBaseClass() {
            MSAdminBase msAdminBase = new MSAdminBase();
            // The cast yields the IMSAdminBase view of the created object that all later calls go
            // through.
            adminBaseInterface = (IMSAdminBase)msAdminBase;
        }

        /// <summary>
        /// Returns byte[], string, UInt32 or string[] depending on the stored type, or null for any
        /// other type or when no value is stored at the path. Other metabase errors are thrown.
        /// </summary>
        public object GetMetabaseData(int metabaseDataId, string metabaseDataPath)
        {
            METADATA_RECORD mdRecord = new METADATA_RECORD();

            mdRecord.dwMDIdentifier = (UInt32)metabaseDataId;
            // Inherit asks GetData to also return values set on parent keys, not just ones stored
            // at the exact path.
            mdRecord.dwMDAttributes = (UInt32)METADATA_ATTRIBUTES.METADATA_INHERIT;
            mdRecord.dwMDUserType = (UInt32)METADATA_USER_TYPE.IIS_MD_UT_SERVER;
            // Asking for any type lets GetData write the real type into dwMDDataType, which the
            // switch below reads.
            mdRecord.dwMDDataType = (UInt32)METADATA_TYPES.ALL_METADATA;

            Object metabaseData = null;
            IntPtr mdPathHandle = IntPtr.Zero;

            try
            {
                // A default IntPtr is zero, so the path /LM is opened from the metabase root.
                IntPtr rootHandle = new IntPtr();
                adminBaseInterface.OpenKey(rootHandle, "/LM", (UInt32)METADATA_PERMISSION_READ, 20, out mdPathHandle);

                if (mdPathHandle == IntPtr.Zero)
                {
                    throw new ExternalException("Error opening handle to Metabase root.");
                }

                try
                {
                    UInt32 radl = 0;

                    try
                    {
                        // This first call has a zero-length, null buffer, so for any stored value
                        // it fails with the insufficient-buffer error and reports the size needed
                        // in radl.
                        adminBaseInterface.GetData(mdPathHandle, metabaseDataPath, ref mdRecord, out radl);
                    }
                    catch (COMException ce)
                    {
                        // if ERROR_INSUFFICIENT_BUFFER is returned, then the required data buffer len is in radl.
                        if (ce.ErrorCode == unchecked((int)0x8007007A) /* ERROR_INSUFFICIENT_BUFFER */)
                        {
                            // For example, a 20-character string needs 42 bytes: 21 UTF-16
                            // characters including the terminator.
                            mdRecord.pbMDData = Marshal.AllocCoTaskMem((int)radl);

                            if (mdRecord.pbMDData == IntPtr.Zero)
                            {
                                throw new ExternalException("Unable to allocate memory for Metabase data buffer.");
                            }

                            // The second GetData call uses this length as the buffer's capacity.
                            mdRecord.dwMDDataLen = radl;

                            adminBaseInterface.GetData(mdPathHandle, metabaseDataPath, ref mdRecord, out radl);
                        }
                        else if (ce.ErrorCode != unchecked((int)0x800CC801) /* MD_ERROR_DATA_NOT_FOUND */
                            && ce.ErrorCode != unchecked((int)0x80070003) /* ERROR_PATH_NOT_FOUND */)
                        {
                            throw;
                        }
                    }
               
                    switch (mdRecord.dwMDDataType)
                    {
                        case (UInt32)METADATA_TYPES.BINARY_METADATA:
                            byte[] bData = new byte[(int)(mdRecord.dwMDDataLen)];
                            Marshal.Copy(mdRecord.pbMDData, bData, 0, bData.Length);
                            metabaseData = bData;
                            break;
                        case (UInt32)METADATA_TYPES.STRING_METADATA:
                            metabaseData = Marshal.PtrToStringUni(mdRecord.pbMDData);
                            break;
                        case (UInt32)METADATA_TYPES.DWORD_METADATA:
                            // The four bytes are read as a signed int and reinterpreted as
                            // unsigned, so a stored 0xFFFFFFFF comes back as 4294967295.
                            metabaseData = (UInt32)Marshal.ReadInt32(mdRecord.pbMDData);
                            break;
                        case (UInt32)METADATA_TYPES.MULTISZ_METADATA:
                            byte[] msData = new byte[(int)(mdRecord.dwMDDataLen)];
                            Marshal.Copy(mdRecord.pbMDData, msData, 0, msData.Length);
                            // A multi-string ends with the last string's null and one more null,
                            // four bytes in all, which are cut before splitting. For example,
                            // {"a","b"} is stored as 10 bytes; dropping 4 leaves "a\0b", which
                            // splits to two strings. Anything shorter than 4 bytes gives an empty
                            // array.
                            metabaseData = mdRecord.dwMDDataLen < 4 ? new string[0] : System.Text.Encoding.Unicode.GetString(msData, 0, (int)mdRecord.dwMDDataLen - 4).Split(new Char[] { '\0' });
                            break;
                    }
                }
                finally
                {
                    // Closing here, inside the outer try, means the key is released before the
                    // buffer is freed and even when GetData throws.
                    adminBaseInterface.CloseKey(mdPathHandle);
                }

                return metabaseData;
            }
            finally
            {
                // The pointer is still zero when the first GetData succeeded or failed without a
                // retry, so nothing is freed then.
                if (mdRecord.pbMDData != System.IntPtr.Zero)
                {
                    Marshal.FreeCoTaskMem(mdRecord.pbMDData);
                }
            }
        }

        /// <summary>
        /// Stores a string, byte[], string[], UInt32 or int at a path under /LM, choosing the
        /// metabase type from the value's .NET type; a null value throws before the metabase is
        /// touched.
        /// </summary>
        public void SetMetabaseData(int metabaseDataId, string metabaseDataPath, object data)
        {
            if (data == null)
            {
                throw new ArgumentNullException("data");
            }

            METADATA_RECORD mdRecord = new METADATA_RECORD();

            mdRecord.dwMDIdentifier = (UInt32)metabaseDataId;
            mdRecord.dwMDAttributes = (UInt32)METADATA_ATTRIBUTES.METADATA_INHERIT;
            mdRecord.dwMDUserType = (UInt32)METADATA_USER_TYPE.IIS_MD_UT_SERVER;

            try
            {
                IntPtr mdPathHandle = IntPtr.Zero;

                try
                {
                    IntPtr rootHandle = new IntPtr();

                    // Write access is needed for SetData; read is combined with it in the same bit
                    // mask, giving 3.
                    adminBaseInterface.OpenKey(rootHandle, "/LM", (UInt32)METADATA_PERMISSION_READ | (UInt32)METADATA_PERMISSION_WRITE, 20, out mdPathHandle);

                    if (mdPathHandle == IntPtr.Zero)
                    {
                        throw new ExternalException("Error occured opening IIS Metabase!");
                    }

                    if (data is string)   // is string
                    {
                        String stringData = data as string;

                        mdRecord.dwMDDataType = (UInt32)METADATA_TYPES.STRING_METADATA;

                        // Appending the terminator makes both the byte count and the copied buffer
                        // include it, so "abc" is stored as 8 bytes.
                        stringData += '\0';

                        mdRecord.dwMDDataLen = (UInt32)System.Text.Encoding.Unicode.GetByteCount(stringData);
                        mdRecord.pbMDData = Marshal.StringToCoTaskMemUni(stringData);
                        if (mdRecord.pbMDData == IntPtr.Zero)
                        {
                            throw new Exception("Unable to allocate string data buffer for Metabase entry.");
                        }
                    }
                    else if (data is System.Array)
                    {
                        // The byte[] and string[] checks both run on any array, and at most one of
                        // them matches.
                        byte[] tempData = data as byte[];

                        if (tempData != null)
                        {
                            mdRecord.dwMDDataType = (UInt32)METADATA_TYPES.BINARY_METADATA;
                            mdRecord.dwMDDataLen = (UInt32)tempData.Length;

                            mdRecord.pbMDData = Marshal.AllocCoTaskMem(tempData.Length);
                            
                            if (mdRecord.pbMDData == IntPtr.Zero)
                            {
                                throw new Exception("Unable to allocate binary data buffer for Metabase entry.");
                            }
                       
                            Marshal.Copy(tempData, 0, mdRecord.pbMDData, (int)mdRecord.dwMDDataLen);
                        }

                        string[] stringArrayData = data as string[];

                        if (stringArrayData != null)
                        {
                            mdRecord.dwMDDataType = (UInt32)METADATA_TYPES.MULTISZ_METADATA;

                            ArrayList bytes = new ArrayList();

                            foreach (String st in stringArrayData)
                            {
                                bytes.AddRange(System.Text.Encoding.Unicode.GetBytes(st + '\0'));
                            }

                            // The two extra zero bytes end the list after the last string's own
                            // terminator, so {"a","b"} becomes 4 + 4 + 2 = 10 bytes, matching the
                            // four-byte trim in GetMetabaseData.
                            bytes.AddRange(new Byte[2]);

                            // Passing the Byte type makes ToArray return a byte[] rather than an
                            // object[], so the cast succeeds.
                            tempData = (Byte[])bytes.ToArray(Type.GetType("System.Byte"));

                            mdRecord.dwMDDataLen = (UInt32)tempData.Length;

                            mdRecord.pbMDData = Marshal.AllocCoTaskMem(tempData.Length);

                            Marshal.Copy(tempData, 0, mdRecord.pbMDData, (int)mdRecord.dwMDDataLen);
                        }
                    }
                    else if (data is UInt32)
                    {
                        // Casting through UInt32 to int keeps the bit pattern, so 4294967295 is
                        // written as -1, the same four bytes.
                        int intData = (int)(UInt32)data;

                        mdRecord.dwMDDataType = (UInt32)METADATA_TYPES.DWORD_METADATA;
                        mdRecord.dwMDDataLen = (UInt32)Marshal.SizeOf(typeof(UInt32));
                        mdRecord.pbMDData = Marshal.AllocCoTaskMem((int)mdRecord.dwMDDataLen);
                       
                        Marshal.WriteInt32(mdRecord.pbMDData, intData);

                        if (mdRecord.pbMDData == IntPtr.Zero)
                        {
                            throw new Exception("Unable to allocate DWORD data buffer for Metabase entry.");
                        }
                    }
                    else if (data is int)
                    {
                        int intData = (int)data;

                        mdRecord.dwMDDataType = (UInt32)METADATA_TYPES.DWORD_METADATA;
                        mdRecord.dwMDDataLen = (UInt32)Marshal.SizeOf(typeof(UInt32));
                        mdRecord.pbMDData = Marshal.AllocCoTaskMem((int)mdRecord.dwMDDataLen);

                        Marshal.WriteInt32(mdRecord.pbMDData, (int)intData);

                        if (mdRecord.pbMDData == IntPtr.Zero)
                        {
                            throw new Exception("Unable to allocate DWORD data buffer for Metabase entry.");
                        }
                    }

                    // The path is resolved relative to the /LM handle, and the record's buffer
                    // must stay allocated until this call returns.
                    adminBaseInterface.SetData(mdPathHandle, metabaseDataPath, ref mdRecord);
                }
                finally
                {
                    // call close key to close the metabase key
                    adminBaseInterface.CloseKey(mdPathHandle);

                    // Need to call save data to make sure changes are serialized to DB
                    adminBaseInterface.SaveData();
                }
            }
            finally
            {
                // Every buffer this method allocates, whichever type branch ran, is released here
                // after the key is closed and SaveData has been called.
                if (mdRecord.pbMDData != System.IntPtr.Zero)
                {
                    Marshal.FreeCoTaskMem(mdRecord.pbMDData);
                }
            }
        }
    }
}
