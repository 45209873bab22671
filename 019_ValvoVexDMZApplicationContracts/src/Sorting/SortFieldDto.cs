/*
 * One sort key; ToString renders it as the field, a colon, then the direction's enum name.
 */
namespace ValvoVex.DMZ.Application.Contracts.Sorting;

public class SortFieldDto
{
    public string SortField { get; set; }
    public SortDirectionEnum SortDirection { get; set; }

    public override string ToString() => $"{SortField}:{SortDirection}";
}
