/*
 * One named cell of a report run row, with an untyped value.
 */
namespace ValvoVex.DMZ.Application.Contracts.Reports
{
    public class ReportRunColumnResultDto
    {
        public string Name { get; set; }
        public object Value { get; set; }
    }
}
