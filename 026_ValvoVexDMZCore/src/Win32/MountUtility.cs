using System;
using System.IO;
using System.Runtime.InteropServices;

namespace ValvoVex.DMZ.Core.Win32
{
    /// <summary>
    /// Connects to and disconnects from network shares (UNC paths) with given credentials.
    /// Where the Windows networking API is absent (Mono on Linux), a share counts as mounted when
    /// its path is reachable as it stands (e.g. mounted by the system).
    /// </summary>
    public static class MountUtility
    {
        private const int RESOURCETYPE_DISK = 1;
        private const int ERROR_BAD_NETPATH = 53;

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        private class NETRESOURCE
        {
            public int dwScope;
            public int dwType;
            public int dwDisplayType;
            public int dwUsage;
            public string lpLocalName;
            public string lpRemoteName;
            public string lpComment;
            public string lpProvider;
        }

        [DllImport("mpr.dll", CharSet = CharSet.Unicode)]
        private static extern int WNetAddConnection2(NETRESOURCE netResource, string password, string username, int flags);

        [DllImport("mpr.dll", CharSet = CharSet.Unicode)]
        private static extern int WNetCancelConnection2(string name, int flags, bool force);

        public static void MountShare(string uncPath, string username, string password)
        {
            int result;
            try
            {
                var resource = new NETRESOURCE { dwType = RESOURCETYPE_DISK, lpRemoteName = uncPath.TrimEnd('\\') };
                result = WNetAddConnection2(resource, password, username, 0);
            }
            catch (DllNotFoundException)
            {
                result = Directory.Exists(uncPath) ? 0 : ERROR_BAD_NETPATH;
            }
            catch (EntryPointNotFoundException)
            {
                result = Directory.Exists(uncPath) ? 0 : ERROR_BAD_NETPATH;
            }
            if (result != 0)
                throw new ErrorUtility.WinAPIException("Error mounting share " + uncPath, result);
        }

        public static void UnmountShare(string uncPath)
        {
            int result;
            try
            {
                result = WNetCancelConnection2(uncPath.TrimEnd('\\'), 0, true);
            }
            catch (DllNotFoundException)
            {
                result = 0;
            }
            catch (EntryPointNotFoundException)
            {
                result = 0;
            }
            if (result != 0)
                throw new ErrorUtility.WinAPIException("Error unmounting share " + uncPath, result);
        }
    }
}
