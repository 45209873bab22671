/*
 * Declares local copies of the FNCClient11Lib COM library's enums and event delegate types. The
 * TypeIdentifier attribute on each gives a scope and name so the runtime can treat it as
 * equivalent to the same type from that library. The enums also carry a Guid. They name download
 * stages, notification property keys and language codes. The two delegates give the handler shapes
 * for the download-begin and download-complete events, the second receiving an integer result
 * code. Warning 1591 is turned off because most members have no XML doc comments.
 */
#pragma warning disable 1591

namespace FNCClient11Lib
{
    
    
    /// <summary>
    /// TStage is the enumerator that determines the current stage of the download process.
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("DC9C4C78-3EAC-439F-9FF2-27428FD07967")]
    [System.Runtime.InteropServices.TypeIdentifierAttribute("3887bb11-c78b-4ad4-8406-6083a549875e", "FNCClient11Lib.TStage")]
    public enum TStage
    {
        /// <summary>
        /// Zero is the default of any uninitialised TStage field, so a stage that was never set
        /// reads as TSunknown.
        /// </summary>
        TSunknown = 0,
        
        TSstart = 1,
        
        TSinprocess = 2,
        
        TSend = 3,
    }
    
    [System.Runtime.InteropServices.GuidAttribute("62AF7C1A-E11A-4561-8442-EA199E5D623E")]
    [System.Runtime.InteropServices.TypeIdentifierAttribute("3887bb11-c78b-4ad4-8406-6083a549875e", "FNCClient11Lib.NotificationProperty")]
    public enum NotificationProperty
    {
        /// <summary>
        /// The keys run from 0 to 35 with no gaps. A key's number, not its name, is what the enum's
        /// underlying value carries, so each number must stay fixed.
        /// </summary>
        NP_TITLE = 0,
        
        NP_DOWNLOAD_URL = 1,
        
        NP_PRODUCT_CODE = 2,
        
        NP_PRODUCT_VERSION = 3,
        
        NP_ID = 4,
        
        NP_PRODUCT_NAME = 5,
        
        NP_DOWNLOAD_SIZE = 6,
        
        NP_COMMAND_LINE = 7,
        
        NP_TARGETDIR = 8,
        
        NP_ADDITIONAL_INFO_URL = 9,
        
        NP_DESCRIPTION = 10,
        
        NP_CATEGORY = 11,
        
        NP_LOCAL_FILENAME = 12,
        
        NP_BASKET_PRIORITY = 13,
        
        NP_BASKETABLE = 14,
        
        NP_INSTALL_PACKAGE_TYPE = 15,
        
        NP_AUTHENTICATION_REQUIRED = 16,
        
        NP_INSTALL_INSTRUCTIONS = 17,
        
        NP_TYPE = 18,
        
        NP_AUTHENTICATION_QUESTION = 19,
        
        NP_AUTHENTICATION_NOT_ENTITLED_MSG = 20,
        
        NP_AUTHENTICATION_INFO_URL = 21,
        
        NP_CALLOUT_URL = 22,
        
        NP_SECURITY_TYPE = 23,
        
        NP_SECURITY_SIGNATURE = 24,
        
        NP_START_DATE = 25,
        
        NP_EXPIRE_DATE = 26,
        
        NP_NEW = 27,
        
        NP_HIDDEN = 28,
        
        NP_SECONDARY_URL = 29,
        
        NP_DOWNLOAD_TYPE = 30,
        
        NP_DBVERSION_ID = 31,
        
        NP_PRODUCT_DISPLAY_NAME = 32,
        
        NP_ELEVATION_REQUIRED = 33,
        
        NP_SEVERITY = 34,
        
        NP_CLIENT_ACTION = 35,
    }
    
    
    [System.Runtime.InteropServices.GuidAttribute("F44DFA35-83D4-459B-AE0C-41A8CCC2C16E")]
    [System.Runtime.InteropServices.TypeIdentifierAttribute("3887bb11-c78b-4ad4-8406-6083a549875e", "FNCClient11Lib.LanguageCode")]
    public enum LanguageCode
    {
        /// <summary>
        /// These are Windows locale identifiers, not a contiguous range. For example, English is
        /// 1033 (0x0409), while FrenchCanada is 3084 (0x0C0C) and shares primary language 0x0C with
        /// FrenchFrance 1036 (0x040C). Members are not sorted by value, so code must not assume an
        /// order or loop over a numeric range.
        /// </summary>
        Basque = 1069,
        
        Bulgarian = 1026,
        
        Catalan = 1027,
        
        Croatian = 1050,
        
        Czech = 1029,
        
        Danish = 1030,
        
        Dutch = 1043,
        
        English = 1033,
        
        Finnish = 1035,
        
        FrenchFrance = 1036,
        
        FrenchCanada = 3084,
        
        German = 1031,
        
        Greek = 1032,
        
        Hungarian = 1038,
        
        Italian = 1040,
        
        Norwegian = 1044,
        
        Polish = 1045,
        
        PortugueseBrazil = 1046,
        
        /// <summary>
        /// PortuguesePortugal 2070 (0x0816) differs from PortugueseBrazil 1046 (0x0416) only in the
        /// sublanguage bits above the low ten.
        /// </summary>
        PortuguesePortugal = 2070,
        
        Romanian = 1048,
        
        Slovak = 1051,
        
        Slovenian = 1060,
        
        SerbianCyrillic = 2074,
        
        Spanish = 1034,
        
        Swedish = 1053,
        
        ChineseTraditional = 1028,
        
        /// <summary>
        /// ChineseSimplified 2052 (0x0804) and ChineseTraditional 1028 (0x0404) share primary
        /// language 0x04 and differ only in sublanguage.
        /// </summary>
        ChineseSimplified = 2052,
        
        Indonesian = 1057,
        
        Japanese = 1041,
        
        Korean = 1042,
        
        Russian = 1049,
        
        Thai = 1054,
        
        /// <summary>
        /// Any integer can be cast to LanguageCode without error, even one matching no member here.
        /// Code must check with Enum.IsDefined before trusting such a value.
        /// </summary>
        Turkish = 1055,
    }

    /// <summary>
    /// OnDownloadBegin event generated when downloading begins
    /// </summary>
    /// <returns>
    /// Nothing.
    /// </returns>
    [System.Runtime.InteropServices.TypeIdentifierAttribute("3887bb11-c78b-4ad4-8406-6083a549875e", "FNCClient11Lib._INotificationEvents6_OnDownloadBeginEventHandler")]
    public delegate void _INotificationEvents6_OnDownloadBeginEventHandler();

    /// <summary>
    /// OnDownloadComplete event generated when downloading ends
    /// </summary>
    /// <param name="nResultCode">
    /// [in] download result code
    /// </param>
    /// <returns>
    /// Nothing.
    /// </returns>
    [System.Runtime.InteropServices.TypeIdentifierAttribute("3887bb11-c78b-4ad4-8406-6083a549875e", "FNCClient11Lib._INotificationEvents6_OnDownloadCompleteEventHandler")]
    public delegate void _INotificationEvents6_OnDownloadCompleteEventHandler([System.Runtime.InteropServices.InAttribute()] int nResultCode);

}
#pragma warning restore 1591
