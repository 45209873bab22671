// Stand-in for the IIS metabase COM class MSAdminBase (the IIS Admin Base Object, CLSID
// a9e69610-b80d-11d0-b9b9-00a0c922e750), which exists only on Windows with IIS 6 management.
// `new MSAdminBase()` yields a real COM object: the class factory callback hands out the COM
// interface of a managed MetabaseStore, so the caller's own [ComImport] IMSAdminBase declaration
// reaches it through QueryInterface and the vtable, as it would reach IIS.
// The store keeps values by key path and property id, in memory and in an XML file:
// the file named by the environment variable MSADMINBASE_FILE, else
// <CommonApplicationData>/MSAdminBase/MetaBase.xml. Only the members the callers use do work
// (OpenKey, CloseKey, GetData, SetData, SaveData); the other vtable slots answer E_NOTIMPL.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using System.Xml;

namespace Windows.Services.Iis.Metabase
{
    /// <summary>The COM class itself: creation goes through the registered object creation callback.</summary>
    [ComImport, Guid("a9e69610-b80d-11d0-b9b9-00a0c922e750")]
    public class MSAdminBaseCoClass
    {
    }

    /// <summary>The creatable metabase object.</summary>
    public class MSAdminBase : MSAdminBaseCoClass
    {
        static MSAdminBase()
        {
            ExtensibleClassFactory.RegisterObjectCreationCallback(CreateInstance);
        }

        private static IntPtr CreateInstance(IntPtr aggregator)
        {
            return Marshal.GetIUnknownForObject(new MetabaseStore());
        }
    }

    /// <summary>The record the interface passes by reference (METADATA_RECORD).</summary>
    [StructLayout(LayoutKind.Sequential)]
    internal struct MetadataRecord
    {
        public uint dwMDIdentifier;
        public uint dwMDAttributes;
        public uint dwMDUserType;
        public uint dwMDDataType;
        public uint dwMDDataLen;
        public IntPtr pbMDData;
        public uint dwMDDataTag;
    }

    /// <summary>IMSAdminBase up to SaveData, in vtable order; each method returns its HRESULT.</summary>
    [ComVisible(true), Guid("70B51430-B6CA-11d0-B9B9-00A0C922E750")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    internal interface IMSAdminBaseStore
    {
        [PreserveSig] int AddKey();
        [PreserveSig] int DeleteKey();
        [PreserveSig] int DeleteChildKeys();
        [PreserveSig] int EnumKeys();
        [PreserveSig] int CopyKey();
        [PreserveSig] int RenameKey();
        [PreserveSig] int SetData(IntPtr hMDHandle, [MarshalAs(UnmanagedType.LPWStr)] string pszMDPath, IntPtr pmdrMDData);
        [PreserveSig] int GetData(IntPtr hMDHandle, [MarshalAs(UnmanagedType.LPWStr)] string pszMDPath, IntPtr pmdrMDData, out uint pdwMDRequiredDataLen);
        [PreserveSig] int DeleteData();
        [PreserveSig] int EnumData();
        [PreserveSig] int GetAllData();
        [PreserveSig] int DeleteAllData();
        [PreserveSig] int CopyData();
        [PreserveSig] int GetDataPaths();
        [PreserveSig] int OpenKey(IntPtr hMDHandle, [MarshalAs(UnmanagedType.LPWStr)] string pszMDPath, uint dwMDAccessRequested, uint dwMDTimeOut, out IntPtr phMDNewHandle);
        [PreserveSig] int CloseKey(IntPtr hMDHandle);
        [PreserveSig] int ChangePermissions();
        [PreserveSig] int SaveData();
    }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    internal class MetabaseStore : IMSAdminBaseStore
    {
        private const int S_OK = 0;
        private const int E_NOTIMPL = unchecked((int)0x80004001);
        private const int E_INVALIDARG = unchecked((int)0x80070057);
        private const int E_ACCESSDENIED = unchecked((int)0x80070005);
        private const int ERROR_INVALID_HANDLE = unchecked((int)0x80070006);
        private const int ERROR_INSUFFICIENT_BUFFER = unchecked((int)0x8007007A);
        private const int MD_ERROR_DATA_NOT_FOUND = unchecked((int)0x800CC801);
        private const uint METADATA_INHERIT = 1;
        private const uint METADATA_PERMISSION_WRITE = 2;
        private const uint ALL_METADATA = 0;

        private sealed class Value
        {
            public uint Attributes;
            public uint UserType;
            public uint DataType;
            public byte[] Data;
        }

        private sealed class OpenHandle
        {
            public string Path;
            public bool Write;
        }

        // key path ("/LM/W3SVC/1", compared without case) -> property id -> value
        private readonly Dictionary<string, Dictionary<uint, Value>> keys =
            new Dictionary<string, Dictionary<uint, Value>>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<long, OpenHandle> handles = new Dictionary<long, OpenHandle>();
        private long nextHandle = 1;
        private readonly string file;

        public MetabaseStore()
        {
            file = Environment.GetEnvironmentVariable("MSADMINBASE_FILE");
            if (string.IsNullOrEmpty(file))
            {
                file = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "MSAdminBase", "MetaBase.xml");
            }
            keys["/"] = new Dictionary<uint, Value>();
            keys["/LM"] = new Dictionary<uint, Value>();
            Load();
        }

        private static string Combine(string basePath, string path)
        {
            string full = (basePath ?? "/") + "/" + (path ?? "");
            string[] parts = full.Replace('\\', '/').Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries);
            return "/" + string.Join("/", parts);
        }

        private static string Parent(string path)
        {
            int i = path.LastIndexOf('/');
            return i <= 0 ? "/" : path.Substring(0, i);
        }

        public int OpenKey(IntPtr hMDHandle, string pszMDPath, uint dwMDAccessRequested, uint dwMDTimeOut, out IntPtr phMDNewHandle)
        {
            phMDNewHandle = IntPtr.Zero;
            string basePath = "/";
            if (hMDHandle != IntPtr.Zero)
            {
                OpenHandle parent;
                if (!handles.TryGetValue(hMDHandle.ToInt64(), out parent)) return ERROR_INVALID_HANDLE;
                basePath = parent.Path;
            }
            string path = Combine(basePath, pszMDPath);
            if (!keys.ContainsKey(path)) return unchecked((int)0x80070003); // ERROR_PATH_NOT_FOUND
            long id = nextHandle++;
            handles[id] = new OpenHandle { Path = path, Write = (dwMDAccessRequested & METADATA_PERMISSION_WRITE) != 0 };
            phMDNewHandle = new IntPtr(id);
            return S_OK;
        }

        public int CloseKey(IntPtr hMDHandle)
        {
            return handles.Remove(hMDHandle.ToInt64()) ? S_OK : ERROR_INVALID_HANDLE;
        }

        public int GetData(IntPtr hMDHandle, string pszMDPath, IntPtr pmdrMDData, out uint pdwMDRequiredDataLen)
        {
            pdwMDRequiredDataLen = 0;
            OpenHandle handle;
            if (!handles.TryGetValue(hMDHandle.ToInt64(), out handle)) return ERROR_INVALID_HANDLE;
            if (pmdrMDData == IntPtr.Zero) return E_INVALIDARG;
            MetadataRecord record = (MetadataRecord)Marshal.PtrToStructure(pmdrMDData, typeof(MetadataRecord));

            // With METADATA_INHERIT a value missing on the key is taken from the nearest parent key.
            string path = Combine(handle.Path, pszMDPath);
            Value value = null;
            while (true)
            {
                Dictionary<uint, Value> values;
                if (keys.TryGetValue(path, out values) && values.TryGetValue(record.dwMDIdentifier, out value)) break;
                value = null;
                if (path == "/" || (record.dwMDAttributes & METADATA_INHERIT) == 0) break;
                path = Parent(path);
            }
            if (value == null || (record.dwMDDataType != ALL_METADATA && record.dwMDDataType != value.DataType))
            {
                return MD_ERROR_DATA_NOT_FOUND;
            }
            if (record.pbMDData == IntPtr.Zero || record.dwMDDataLen < value.Data.Length)
            {
                pdwMDRequiredDataLen = (uint)value.Data.Length;
                return ERROR_INSUFFICIENT_BUFFER;
            }
            Marshal.Copy(value.Data, 0, record.pbMDData, value.Data.Length);
            record.dwMDDataLen = (uint)value.Data.Length;
            record.dwMDDataType = value.DataType;
            record.dwMDUserType = value.UserType;
            record.dwMDAttributes = value.Attributes;
            Marshal.StructureToPtr(record, pmdrMDData, false);
            return S_OK;
        }

        public int SetData(IntPtr hMDHandle, string pszMDPath, IntPtr pmdrMDData)
        {
            OpenHandle handle;
            if (!handles.TryGetValue(hMDHandle.ToInt64(), out handle)) return ERROR_INVALID_HANDLE;
            if (!handle.Write) return E_ACCESSDENIED;
            if (pmdrMDData == IntPtr.Zero) return E_INVALIDARG;
            MetadataRecord record = (MetadataRecord)Marshal.PtrToStructure(pmdrMDData, typeof(MetadataRecord));
            if (record.dwMDDataType == ALL_METADATA || (record.dwMDDataLen > 0 && record.pbMDData == IntPtr.Zero))
            {
                return E_INVALIDARG;
            }
            byte[] data = new byte[record.dwMDDataLen];
            if (data.Length > 0) Marshal.Copy(record.pbMDData, data, 0, data.Length);

            // Missing keys on the way are created, as the metabase does on SetData.
            string path = Combine(handle.Path, pszMDPath);
            for (string p = path; !keys.ContainsKey(p); p = Parent(p))
            {
                keys[p] = new Dictionary<uint, Value>();
            }
            keys[path][record.dwMDIdentifier] = new Value
            {
                Attributes = record.dwMDAttributes,
                UserType = record.dwMDUserType,
                DataType = record.dwMDDataType,
                Data = data
            };
            return S_OK;
        }

        public int SaveData()
        {
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(file)));
            XmlDocument doc = new XmlDocument();
            XmlElement root = doc.CreateElement("MetaBase");
            doc.AppendChild(root);
            foreach (KeyValuePair<string, Dictionary<uint, Value>> key in keys)
            {
                XmlElement keyElement = doc.CreateElement("Key");
                keyElement.SetAttribute("Path", key.Key);
                foreach (KeyValuePair<uint, Value> item in key.Value)
                {
                    XmlElement data = doc.CreateElement("Data");
                    data.SetAttribute("Id", item.Key.ToString(CultureInfo.InvariantCulture));
                    data.SetAttribute("Type", item.Value.DataType.ToString(CultureInfo.InvariantCulture));
                    data.SetAttribute("Attributes", item.Value.Attributes.ToString(CultureInfo.InvariantCulture));
                    data.SetAttribute("UserType", item.Value.UserType.ToString(CultureInfo.InvariantCulture));
                    data.InnerText = Convert.ToBase64String(item.Value.Data);
                    keyElement.AppendChild(data);
                }
                root.AppendChild(keyElement);
            }
            doc.Save(file);
            return S_OK;
        }

        private void Load()
        {
            if (!File.Exists(file)) return;
            XmlDocument doc = new XmlDocument();
            doc.Load(file);
            foreach (XmlElement keyElement in doc.DocumentElement.SelectNodes("Key"))
            {
                Dictionary<uint, Value> values = new Dictionary<uint, Value>();
                foreach (XmlElement data in keyElement.SelectNodes("Data"))
                {
                    values[uint.Parse(data.GetAttribute("Id"), CultureInfo.InvariantCulture)] = new Value
                    {
                        DataType = uint.Parse(data.GetAttribute("Type"), CultureInfo.InvariantCulture),
                        Attributes = uint.Parse(data.GetAttribute("Attributes"), CultureInfo.InvariantCulture),
                        UserType = uint.Parse(data.GetAttribute("UserType"), CultureInfo.InvariantCulture),
                        Data = Convert.FromBase64String(data.InnerText)
                    };
                }
                keys[keyElement.GetAttribute("Path")] = values;
            }
        }

        public int AddKey() { return E_NOTIMPL; }
        public int DeleteKey() { return E_NOTIMPL; }
        public int DeleteChildKeys() { return E_NOTIMPL; }
        public int EnumKeys() { return E_NOTIMPL; }
        public int CopyKey() { return E_NOTIMPL; }
        public int RenameKey() { return E_NOTIMPL; }
        public int DeleteData() { return E_NOTIMPL; }
        public int EnumData() { return E_NOTIMPL; }
        public int GetAllData() { return E_NOTIMPL; }
        public int DeleteAllData() { return E_NOTIMPL; }
        public int CopyData() { return E_NOTIMPL; }
        public int GetDataPaths() { return E_NOTIMPL; }
        public int ChangePermissions() { return E_NOTIMPL; }
    }
}
