/*
 * A request type with no data, for operations that need no input.
 */
namespace ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS
{
    public class EmptyRequest : IRequest { }
}
