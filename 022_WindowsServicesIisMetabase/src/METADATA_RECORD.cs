namespace Windows.Services.Iis.Metabase
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Sequential layout matches the native record passed by reference to GetData and SetData;
    /// field order and types must stay as declared.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct METADATA_RECORD
    {
        public UInt32 dwMDIdentifier;         // Type of metadata
        public UInt32 dwMDAttributes;         // Attributes for the data item
        public UInt32 dwMDUserType;           // User Type of the data item
        public UInt32 dwMDDataType;           // Data type of the data item
        /// <summary>
        /// Byte count of the buffer, including terminating nulls for text types.
        /// </summary>
        public UInt32 dwMDDataLen;            // Length of the data block
        public IntPtr pbMDData;             // Pointer to the data
        /// <summary>
        /// Not set by this code, so it stays zero.
        /// </summary>
        public UInt32 dwMDDataTag;            // Type independent 32 bits
    }
}
