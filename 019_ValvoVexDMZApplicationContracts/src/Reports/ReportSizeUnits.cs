/*
 * Report size units KB, MB and GB at 0 to 2, plus Unknown at 3, each labelled through a
 * DescriptionAttribute.
 */
using System.ComponentModel;

namespace ValvoVex.DMZ.Application.Contracts.Reports
{
    public enum ReportSizeUnits
    {
        //ReportUnitKB
        [Description("Kilobytes (KB)")]
        KB = 0,

        //ReportUnitMB
        [Description("Megabytes (MB)")]
        MB = 1,

        [Description("Gigabytes (GB)")]
        GB = 2,

        [Description("Unknown")]
        Unknown = 3 //RU_UNKNOWN
    }
}
