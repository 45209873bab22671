namespace ValvoVex.DMZ.Application.Contracts.Result
{
    /// <summary>
    /// Marker for every result a handler returns.
    /// </summary>
    public interface IResult
    {
    }
}
