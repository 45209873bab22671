/*
 * Report grouping periods from month down to hour at 0 to 3, with NONE at 4; a
 * DescriptionAttribute holds each display label.
 */
using System.ComponentModel;

namespace ValvoVex.DMZ.Application.Contracts.Reports
{
    public enum ReportTimePeriods
    {
        [Description("By Month")]
        ByMonth = 0,//RT_BY_MONTH,

        [Description("By Week")]
        ByWeek = 1, //RT_BY_WEEK,

        [Description("By Day")]
        ByDay = 2,  //RT_BY_DAY,

        [Description("By Hour")]
        ByHour = 3, //RT_BY_HOUR,

        [Description("None")]
        NONE = 4,   //RT_NONE
    }
}
