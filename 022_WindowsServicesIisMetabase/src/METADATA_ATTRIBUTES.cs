using System;

namespace Windows.Services.Iis.Metabase
{
    /// <summary>
    /// Flags combine with bitwise OR.
    /// </summary>
    public enum METADATA_ATTRIBUTES : uint
    {
        METADATA_NO_ATTRIBUTES = 0x0000,

        METADATA_INHERIT = 0x0001,                  // Attribute Inheritance enabled
        METADATA_PARTIAL_PATH = 0x0002,             // Partial Path is allowed
        METADATA_SECURE = 0x0004,                   // This attribute is secure
                                                    // - can only be modified and read via a secure channel.
        METADATA_REFERENCE = 0x0008,                // The data value is a reference to another metadata item,
                                                    // The format of the data value is expected to be
                                                    // <path>:<meta_id>
        METADATA_VOLATILE = 0x0010,                 // Data value is not saved persistently
        /// <summary>
        /// Set on data returned from a parent path, not used when writing.
        /// </summary>
        METADATA_ISINHERITED = 0x0020,              // Data value is inherited
        METADATA_INSERT_PATH = 0x0040,              // Insert Path on enumeration
        METADATA_LOCAL_MACHINE_ONLY = 0x0080,       // Secure Read Only on a Local Machine
        METADATA_NON_SECURE_ONLY = 0x0100,          // Read non-Secure Attr Only 
    }
}
