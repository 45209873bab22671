using System;

namespace Windows.Services.Iis.Metabase
{
    /// <summary>
    /// Native handle information: the permissions and change number for a handle.
    /// </summary>
    public struct METADATA_HANDLE_INFO
    {
        public UInt32 dwMDPermissions;              // permissions user has for this handle
        public UInt32 dwMDSystemChangeNumber;       // system change number
    }
}
