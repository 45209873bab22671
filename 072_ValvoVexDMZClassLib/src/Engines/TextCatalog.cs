namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Error numbers the handlers report.</summary>
    public static class resstring_en_US
    {
        public const int ERR_REQUEST_ACCESS_DENIDED = 2010;
        public const int ERR_INVALID_ORGID = 2056;
    }

    /// <summary>Numbers of messages in the language catalogue (Languages\xx.txt).</summary>
    public static class resint_US
    {
        public const int IDS_ERROR_INVALID_ORGID = 60101;
        public const int IDS_ERROR_GLOBAL_ADMIN_CANNOT_MODIFY_ON_GLOBAL_ORG = 60102;
    }

    /// <summary>Numbers of messages in the language catalogue.</summary>
    public static class MessageIDs
    {
        public const int IDS_ERROR_ORGID_CAN_NOT_BE_NULL_OR_EMPTY = 60103;
        public const int IDS_ERROR_AT_LEAST_ONE_OF_THESE_OPTIONS_SHOULD_BE_ENABLE = 60104;
        public const int IDS_ERROR_SFS_WITH_FF_OPTION_ARE_NOT_ALLOWED = 60105;
    }
}
