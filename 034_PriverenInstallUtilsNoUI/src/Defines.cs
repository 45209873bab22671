using System;
using System.Runtime.InteropServices;

namespace Priveren.InstallUtilsNoUI
{
    /// <summary>Return codes handed back to the install script (0 = success, as the other calls return).</summary>
    public static class Defines
    {
        public const int INSTALLUTILSNOUI_SUCCESS = 0;
        public const int INSTALLUTILSNOUI_ERROR_INVALID_PARAM = 1;
        public const int INSTALLUTILSNOUI_ERROR_TASK_NOT_FOUND = 2;
        public const int INSTALLUTILSNOUI_ERROR_TASK_CREATE_FAILED = 3;
        public const int INSTALLUTILSNOUI_ERROR_UNEXPECTED = -1;

        /// <summary>The install script's TRUE.</summary>
        public const int INSTALLUTILSNOUI_HELPER_TREAT_AS_TRUE = 1;
    }

    /// <summary>Win32 error codes that the Restart Manager calls return.</summary>
    public enum MRM_ERROR_CODES
    {
        ERROR_SUCCESS = 0,
        ERROR_INVALID_HANDLE = 6,
        ERROR_OUTOFMEMORY = 14,
        ERROR_WRITE_FAULT = 29,
        ERROR_SEM_TIMEOUT = 121,
        ERROR_BAD_ARGUMENTS = 160,
        ERROR_MORE_DATA = 234,
        ERROR_CANCELLED = 1223,
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct RM_UNIQUE_PROCESS
    {
        public int dwProcessId;
        public System.Runtime.InteropServices.ComTypes.FILETIME ProcessStartTime;
    }

    public enum RM_APP_TYPE
    {
        RmUnknownApp = 0,
        RmMainWindow = 1,
        RmOtherWindow = 2,
        RmService = 3,
        RmExplorer = 4,
        RmConsole = 5,
        RmCritical = 1000,
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct RM_PROCESS_INFO
    {
        public RM_UNIQUE_PROCESS Process;

        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
        public string strAppName;

        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
        public string strServiceShortName;

        public RM_APP_TYPE ApplicationType;
        public uint AppStatus;
        public uint TSSessionId;

        [MarshalAs(UnmanagedType.Bool)]
        public bool bRestartable;
    }

    internal static class Helper_NativeMethods
    {
        [DllImport("kernel32.dll", SetLastError = true)]
        [return: MarshalAs(UnmanagedType.Bool)]
        internal static extern bool IsWow64Process(IntPtr hProcess, [MarshalAs(UnmanagedType.Bool)] out bool wow64Process);
    }
}

namespace Helper
{
    /// <summary>Return codes of the OS helper calls (0 = success).</summary>
    public enum EPlatformUtilsLibRetVal
    {
        OS_UTILS_SUCCESS = 0,
        OS_UTILS_FAILED = 1,
        OS_UTILS_OBJCREATE_FAILED = 2,
    }
}
