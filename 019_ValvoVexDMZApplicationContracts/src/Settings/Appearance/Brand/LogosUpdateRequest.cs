/*
 * Logo update request; it declares no properties of its own.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Settings.Appearance.Brand
{
    public class LogosUpdateRequest : IRequest
    {
    }
}
