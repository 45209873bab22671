/*
 * One named column value in a report run result.
 */
namespace ValvoVex.DMZ.WebApi.Models.Reports
{
    public class ReportRunColumnResultModel
    {
        public string Name { get; set; }
        public string Value { get; set; }
    }
}
