namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Numbers of the page messages SILI11N.GetMsg looks up (the guest access page's).</summary>
    public static class MsgID
    {
        public const int I20013_ATTACHMENT_REMOVED = 20013;
        public const int I20016_ADDRESS_REMOVED = 20016;
        public const int I20060_PKG_WAS_SENT = 20060;
        public const int W20269_REPLY_FORBIDDEN = 20269;
        public const int W20270_UNKOWN_XSL = 20270;
        public const int E20271_INVALID_CSRF = 20271;
        public const int W20309_INVALID_CLASSIFICATION_TYPE_SELECTED = 20309;
        public const int E29000_SIGNOFF_SUCCESS = 29000;
        public const int E29001_INVALID_PKG_ACCESS_CODE = 29001;
        public const int E29002_NO_SECURE_SSL_CONNECTION = 29002;
        public const int W29003_NO_CHANGE_IN_GUEST_ACCESS = 29003;
        public const int W29004_MSGBODY_AUTOCLEANED = 29004;
    }
}
