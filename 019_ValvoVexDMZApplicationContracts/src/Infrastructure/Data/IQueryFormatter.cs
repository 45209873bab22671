/*
 * Produces database-specific SQL text: quoted names, parameter names and values, paged or full
 * result queries, and LIKE clauses.
 */
namespace ValvoVex.DMZ.Application.Contracts.Infrastructure.Data
{

    public interface IQueryFormatter
    {
        string FormatName(string name);

        string FormatParameterName(string parameterName);

        string QuoteValue(string value);

        /// <summary>
        /// Builds a query returning pagesize rows starting at offset, ordered by orderby.
        /// </summary>
        string ResultPage(string sql, string orderby, int offset, int pagesize);

        string ResultAll(string sql, string orderby);

        /// <summary>
        /// The four flags default to the common case: escape the column, escape, convert and quote
        /// the match string, and use LIKE rather than NOT LIKE.
        /// </summary>
        string BuildLikeForSQL(string columnname, string matchstr, bool bEscapeColumnName = true, bool bEscapeAndConvertMatchString = true, bool bQuoteMatchString = true, bool bIsNotLike = false);
    }
}
