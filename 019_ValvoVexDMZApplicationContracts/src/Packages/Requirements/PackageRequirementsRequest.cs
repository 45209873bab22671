/*
 * Request with no fields, so it carries no parameters.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Packages.Requirements
{
    public class PackageRequirementsRequest : IRequest
    {
    }
}
