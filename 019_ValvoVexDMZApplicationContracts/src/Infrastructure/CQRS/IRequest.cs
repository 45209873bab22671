namespace ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS
{
    /// <summary>
    /// Marker for every request a handler accepts.
    /// </summary>
    public interface IRequest
    {
    }
}
