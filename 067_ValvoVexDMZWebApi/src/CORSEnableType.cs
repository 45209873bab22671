/*
 * Selects how cross-origin requests are enabled, from disabled to custom.
 */
namespace ValvoVex.DMZ.WebApi
{
    internal enum CORSEnableType
    {
        CORSDisable,
        CORSBasic,
        CORSAll,
        CORSCustom
    }
}
