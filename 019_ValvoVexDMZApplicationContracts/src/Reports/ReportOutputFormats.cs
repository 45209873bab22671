/*
 * Report output formats valued 0 to 4, with Unknown last. Each member carries a
 * DescriptionAttribute whose text is read through reflection.
 */
using System.ComponentModel;

namespace ValvoVex.DMZ.Application.Contracts.Reports
{
    public enum ReportOutputFormats
    {
        [Description("XML")]
        XML = 0,

        [Description("CSV")]
        CSV = 1,

        [Description("Bare HTML")]
        HTMLNAKED = 2,

        [Description("Styled HTML")]
        HTMLSTYLED = 3,

        [Description("Unknown")]
        Unknown = 4 //RF_UNKNOWN
    }
}
