/*
 * Basic report identity (id, title and category) that ReportDetailedModel extends.
 */
using ValvoVex.DMZ.Application.Contracts.Reports;

namespace ValvoVex.DMZ.WebApi.Models.Reports
{
    public class SimpleReportModel
    {
        #region Base Properties
        public int Id { get; set; }
        public string Title { get; set; }
        public ReportCategories Category { get; set; }
        #endregion Base Properties
    }
}
