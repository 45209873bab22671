/*
 * Static helpers for a Windows server tool, grouped by the system API each one uses. Registry
 * helpers locate an installed service, set SMB signing and write arbitrary values. WinNT and IIS
 * directory-service lookups create groups, find account names and return SIDs, and BinSID2StrSID
 * with its byte-array helpers turns binary SIDs into "S-1-…" text. Other helpers read the OS
 * version, domain-controller role, DHCP use and FQDN. Each method stands alone, and no state is
 * shared between calls.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using System.DirectoryServices;
using System.Management;
using System.Net.NetworkInformation;
using System.Net;

namespace SecAuxNET
{
    public class Utils
    {
        /// <summary>
        /// Matches the level-101 buffer layout returned by NetServerGetInfo. Type holds the
        /// server-role bit flags tested in IsDC.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        private struct SERVER_INFO_101
        {
            public int PlatformId;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string Name;
            public int VersionMajor;
            public int VersionMinor;
            public int Type;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string Comment;
        }


        /// <summary>
        /// Labels are chosen from the OS major and minor version numbers only, in
        /// GetWindowsVersion.
        /// </summary>
        public enum WindowsVersion
        {
            Unknown = 0,
            WindowsServer2000,
            WindowsServer2003,
            WindowsServer2008,
            WindowsServer2008R2,
            WindowsServer2012,
            WindowsServer2012R2,
            WindowsServer2016
        }

        [DllImport("Netapi32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        static extern int NetServerGetInfo(
          string serverName,
          int level,
          out IntPtr pSERVER_INFO_XXX);
        [DllImport("Netapi32.dll")]
        static extern void NetApiBufferFree(IntPtr pSERVER_INFO_XXX);

        /// <summary>
        /// Bit flags in SERVER_INFO_101.Type. A set bit marks a backup or primary domain
        /// controller.
        /// </summary>
        const int SV_TYPE_DOMAIN_BAKCTRL = 16; // backup
        const int SV_TYPE_DOMAIN_CTRL = 8;     // primary

        /// <summary>
        /// Returns the folder of the executable in the service's ImagePath. Any failure falls back
        /// to a fixed folder under Program Files; for example, a missing key makes reg null, which
        /// throws.
        /// </summary>
        public static String GetValvoVexProgramFilesDir()
        {
            // Check the system registry first
            try
            {
                RegistryKey reg = Registry.LocalMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\Services\\ValvoVexDMZFTP");
                FileInfo pathInfo = new FileInfo((string)reg.GetValue("ImagePath"));
                return pathInfo.DirectoryName;
            }
            catch (Exception )
            {
            }

            // use the default install location
            return GetProgramFilesDir() + "\\ValvoVex";
        }

        public static String GetProgramFilesDir()
        {
            return Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles);
        }

        public static String GetSystemDir()
        {
            return Environment.GetFolderPath(Environment.SpecialFolder.System);
        }

        /// <summary>
        /// The System folder's parent is used only when %windir% comes back as an empty string.
        /// </summary>
        public static String GetWinDir()
        {
            // Real authoritative value is %windir%
            String windir = Environment.GetEnvironmentVariable("windir");
            if (windir == String.Empty)
            {
                // traverse up one level from System directory
                windir = new DirectoryInfo(GetSystemDir()).Parent.FullName;
            }
            return windir;
        }

        /// <summary>
        /// Server and client releases share version numbers, so any NT 6.1 system maps to
        /// WindowsServer2008R2 and any 10.0 system to WindowsServer2016. Other combinations, for
        /// example 6.4, give Unknown.
        /// </summary>
        public static WindowsVersion GetWindowsVersion()
        {
            if (Environment.OSVersion.Platform == PlatformID.Win32NT)
            {
                switch (Environment.OSVersion.Version.Major)
                {
                    case 5:
                        switch (Environment.OSVersion.Version.Minor)
                        {
                            case 0:
                                return WindowsVersion.WindowsServer2000;
                            case 2:
                                return WindowsVersion.WindowsServer2003;
                        }
                        break;
                    case 6:
                        switch (Environment.OSVersion.Version.Minor)
                        {
                            case 0:
                                return WindowsVersion.WindowsServer2008;
                            case 1:
                                return WindowsVersion.WindowsServer2008R2;
                            case 2:
                                return WindowsVersion.WindowsServer2012;
                            case 3:
                                return WindowsVersion.WindowsServer2012R2;
                        }
                        break;
                    case 10:
                        switch (Environment.OSVersion.Version.Minor)
                        {
                            case 0:
                                return WindowsVersion.WindowsServer2016;
                        }
                        break;
                    default:
                        break;
                }
            }
            return WindowsVersion.Unknown;
        }

        /// <summary>
        /// Values with no case here, such as Unknown, keep the default text "Unknown".
        /// </summary>
        public static String WindowsVersionName(WindowsVersion ver)
        {
            String verName = "Unknown";
            switch (ver)
            {
                case WindowsVersion.WindowsServer2000:
                    verName = "Windows Server 2000";
                    break;
                case WindowsVersion.WindowsServer2003:
                    verName = "Windows Server 2003";
                    break;
                case WindowsVersion.WindowsServer2008:
                        verName = "Windows Server 2008";
                        break;
                case WindowsVersion.WindowsServer2008R2:
                        verName = "Windows Server 2008R2";
                        break;
                case WindowsVersion.WindowsServer2012:
                    verName = "Windows Server 2012";
                    break;
                case WindowsVersion.WindowsServer2012R2:
                    verName = "Windows Server 2012R2";
                    break;
                case WindowsVersion.WindowsServer2016:
                    verName = "Windows Server 2016";
                    break;
            }

            return verName;
        }

        /// <summary>
        /// bClient selects the workstation (client) key or the server key. RequireSecuritySignature
        /// is stored as DWORD 1 or 0. Returns true whenever SetValue does not throw.
        /// </summary>
        public static Boolean SetSMBSigningRequired(Boolean bClient, Boolean bEnabled)
        {
            Boolean bRet = true;
            String keyLocation, valueName;
            if (bClient)
            {
                keyLocation = "System\\CurrentControlSet\\Services\\LanmanWorkStation\\Parameters";
            }
            else
            {
                keyLocation = "System\\CurrentControlSet\\Services\\LanmanServer\\Parameters";
            }
                
            valueName = "RequireSecuritySignature";

            RegistryKey SMBSigningKey = Registry.LocalMachine.OpenSubKey(keyLocation, true);
            int value = bEnabled ? 1 : 0;
            SMBSigningKey.SetValue(valueName, value, RegistryValueKind.DWord);

            return bRet;
        }

        /// <summary>
        /// Only the empty string is rejected.
        /// </summary>
        public static Boolean IsValidAccountName(String newname)
        {
            if (newname.Equals(String.Empty))
                return false;

            return true;
        }


        public static Boolean ChangeCurrentUserRegistryKey(String keypath, String valuename, int valuetype, Object newvalue)
        {
            return ChangeRegistryKey(Registry.CurrentUser, keypath, valuename, valuetype, newvalue);
        }

        public static Boolean ChangeLocalMachineRegistryKey(String keypath, String valuename, int valuetype, Object newvalue)
        {
            return ChangeRegistryKey(Registry.LocalMachine, keypath, valuename, valuetype, newvalue);
        }

        /// <summary>
        /// valuetype 4, which is the numeric value of RegistryValueKind.DWord, stores newvalue as
        /// an int. Any other type stores it as a string. Any exception, such as a missing key (null
        /// regkey) or a failed cast, returns false.
        /// </summary>
        private static Boolean ChangeRegistryKey ( RegistryKey basekey, String keypath, String valuename, int valuetype, Object newvalue)
        {            
            try
            {
                RegistryKey regkey = basekey.OpenSubKey(keypath, true);
                if (valuetype == 4)
                {
                    regkey.SetValue(valuename, (int)newvalue);
                }
                else
                {
                    regkey.SetValue(valuename, (String)newvalue);
                }                    
                return true;
            }
            catch (Exception)
            {
            }            
            return false;
        }

        /// <summary>
        /// Byte 0 is the revision, and byte 1 (the sub-authority count) is skipped. Bytes 2–7 form
        /// the big-endian authority, and every 4 bytes from offset 8 form one little-endian
        /// sub-authority. Example: 01 01 00 00 00 00 00 05 20 00 00 00 gives "S-1-5-32".
        /// </summary>
        public static String BinSID2StrSID(byte[] binSID)
        {
            // Usually in big endien byte ordering pos. 0,2,6,8,12,16,20,24
            // and little endien in pos. 1,3,7,11,15,19,23,27,31,35,39,43,47,51,55,59,63
            String strSID = "";
            
            // Prefix S-
            strSID += "S-";
            
            // Revision
            strSID += (long)binSID[0] + "-";

            // rest of header is skipped
            strSID += BigEndianByteArray2Long(ByteArraySlice(binSID, 2, 6));

            // The bytes after offset 8 must come in whole groups of four, or ByteArraySlice
            // throws.
            for (int i = 8; i < binSID.Length; i = i + 4)
            {
                strSID = strSID + "-" + LittleEndianByteArray2Long(ByteArraySlice(binSID, i, 4));
            }
            return strSID;
        }

        /// <summary>
        /// Example: {0,0,0,0,0,5} gives 5·256⁰ = 5, and {0,1} gives 256.
        /// </summary>
        public static Int64 BigEndianByteArray2Long(byte[] bytearr)
        {
            Int64 longout = 0;
            for (int i = 0; i < bytearr.Length; i++)
             {
               longout += (bytearr[i] * (Int64)Math.Pow(0x100, bytearr.Length - 1 - i));
             }
            return longout;              
        }

        /// <summary>
        /// Example: {0x20,0,0,0} gives 32, and {0,2,0,0} gives 2·256 = 512.
        /// </summary>
        public static Int64 LittleEndianByteArray2Long(byte[] bytearr)
        {
            Int64 longout = 0;
            for (int i = 0; i < bytearr.Length; i++)
             {
               longout += (bytearr[i] * (Int64)Math.Pow(0x100, i));
             }
            return longout;              
        }

        /// <summary>
        /// Array.Copy throws if offset+len runs past the end of the array.
        /// </summary>
        public static byte[] ByteArraySlice(byte[] bytearr, int offset, int len)
        {
            byte[] resultbytearr = new byte[len];
            Array.Copy(bytearr, offset, resultbytearr, 0, len);
            return resultbytearr;
        }

        /// <summary>
        /// Creates a local group on this machine through the WinNT provider. It is committed before
        /// objectSid is read, and its SID is returned as a string. Any failure, for example an
        /// existing name, returns "".
        /// </summary>
        public static String CreateGroup(String groupname, String description)
        {
            DirectoryEntry localDC = new DirectoryEntry("WinNT://" + Environment.MachineName + ",computer");
            DirectoryEntry newGroup = null;

            try
            {
                newGroup = localDC.Children.Add(groupname, "Group");
                newGroup.Invoke("Put", new object[] { "Description", description });
                newGroup.CommitChanges();
                // return the SID
                return BinSID2StrSID((byte[])newGroup.Properties["objectSid"].Value);
            }
            catch (Exception)
            {
            }
            return "";
        }

        /// <summary>
        /// Reads the first AnonymousUserName value from the IIS W3SVC node.
        /// </summary>
        public static String FindIUSRUsername()
        {
            DirectoryEntry localDC = new DirectoryEntry("IIS://" + Environment.MachineName + "/W3SVC");
            return (String)localDC.Properties["AnonymousUserName"][0];
        }

        public static String FindIWAMUsername()
        {
            DirectoryEntry localDC = new DirectoryEntry("IIS://" + Environment.MachineName + "/W3SVC");
            return (String)localDC.Properties["WAMUserName"][0];
        }

        /// <summary>
        /// Reads the logon account from the service key's ObjectName. A ".\" prefix marks a local
        /// account, so ".\svc" returns "svc". Other forms return empty.
        /// </summary>
        public static String FindMIDMZSVCUsername()
        {
            // This is a local user if it has .\ prefix
            RegistryKey reg = Registry.LocalMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\Services\\ValvoVexDMZFTP");
            String userName = reg.GetValue("ObjectName", String.Empty).ToString();

            if (userName.StartsWith(".\\"))
                return userName.Substring(2);

            return String.Empty; // not local MachineName user
        }

        /// <summary>
        /// Looks up a local user. A blank name or any lookup failure returns "".
        /// </summary>
        public static String FindUserSID(String username)
        {
            if (username == String.Empty)
                return String.Empty;

            DirectoryEntry localDC = new DirectoryEntry("WinNT://" + Environment.MachineName + ",computer");
            DirectoryEntry theUser = null;

            // get user info
            try
            {
                theUser = localDC.Children.Find(username, "user");
                return BinSID2StrSID((byte[])theUser.Properties["objectSid"].Value);
            }
            catch (Exception)
            {
            }
            return "";
        }

        /// <summary>
        /// Same as FindUserSID but for a local group, and without the blank-name check.
        /// </summary>
        public static String FindGroupSID(String groupname )
        {
            DirectoryEntry localDC = new DirectoryEntry("WinNT://" + Environment.MachineName + ",computer");
            DirectoryEntry theGroup = null;

            // get group info
            try
            {
                theGroup = localDC.Children.Find(groupname, "group");
                return BinSID2StrSID((byte[])theGroup.Properties["objectSid"].Value);
            }
            catch (Exception)
            {
            }
            return "";
        }

        /// <summary>
        /// Passing a null server name asks about the local machine. A return code of 0 means
        /// success, and the buffer is freed in finally even if marshalling throws.
        /// </summary>
        public static bool IsDC()
        {            
            SERVER_INFO_101 si;
            IntPtr bufPtr = IntPtr.Zero;
            bool returnVal = false;
            try
            {                
                if (NetServerGetInfo(null, 101, out bufPtr) == 0)
                {
                    si = (SERVER_INFO_101)Marshal.PtrToStructure(bufPtr,
                        typeof(SERVER_INFO_101));

                    if ((si.Type & SV_TYPE_DOMAIN_CTRL) > 0 || (si.Type & SV_TYPE_DOMAIN_BAKCTRL) > 0)
                    {
                        returnVal = true;
                    }
                }                
            }
            finally
            {
                NetApiBufferFree(bufPtr);
            }
            return returnVal;
        }

        /// <summary>
        /// Queries WMI for adapter configurations and checks only IP-enabled ones. It returns true
        /// if there are none, or if each one has DHCP enabled.
        /// </summary>
        public static bool AllNetInterfacesUseDHCP()
        {
            bool bRet = true;
            var networkInterfaces = new ManagementClass("Win32_NetworkAdapterConfiguration");
            foreach (ManagementObject networkInterface in networkInterfaces.GetInstances())
            {
                if ((bool)networkInterface["IPEnabled"])
                {
                    if (!(bool)networkInterface["DHCPEnabled"])
                        bRet = false;
                }
            }
            return bRet;
        }

        /// <summary>
        /// Appends the domain only when the host name does not already contain it. Example: "web01"
        /// with "corp.local" gives "web01.corp.local". An empty domain name is contained in any
        /// string, so the bare host name is returned.
        /// </summary>
        public static String GetFQDN()
        {
            String wantedDomainName;
            String hostname;

            wantedDomainName = IPGlobalProperties.GetIPGlobalProperties().DomainName;
            hostname = Dns.GetHostName();

            String retVal = "";
            if (!hostname.Contains(wantedDomainName))
            {
                retVal = hostname + "." + wantedDomainName;
            }
            else
            {
                retVal = hostname;
            }             
            
            return retVal;
        }
    }
}
