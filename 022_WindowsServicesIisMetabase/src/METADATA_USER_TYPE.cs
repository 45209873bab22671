/*
 * Codes for a record's user type field; both accessors send the server value.
 */
namespace Windows.Services.Iis.Metabase
{
    public enum METADATA_USER_TYPE : uint
    {
        IIS_MD_UT_SERVER = 1,
        IIS_MD_UT_FILE = 2,
        IIS_MD_UT_WAM = 100,
        ASP_MD_UT_APP = 101,
        IIS_MD_UT_END_RESERVED = 2000,
    }
}
