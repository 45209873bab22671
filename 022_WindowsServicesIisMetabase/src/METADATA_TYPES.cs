/*
 * Codes for a record's data type field; GetMetabaseData sends zero, then branches on the returned
 * code.
 */
namespace Windows.Services.Iis.Metabase
{
    public enum METADATA_TYPES : uint
    {
        ALL_METADATA = 0,
        DWORD_METADATA = 1,
        STRING_METADATA = 2,
        BINARY_METADATA = 3,
        EXPANDSZ_METADATA = 4,
        MULTISZ_METADATA = 5,
        INVALID_END_METADATA
    }
}
