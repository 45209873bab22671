/*
 * Looks up an organization's public information by the request's id and returns it on the result,
 * or sets a logical error when the lookup returns null.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Org;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Organization
{
    public class GetPublicOrgInfoHandler : IRequestHandler<OrgRequest, PublicOrgInfoResult>
    {
        private readonly IOrgEngine _orgEngine;

        public GetPublicOrgInfoHandler(IOrgEngine orgEngine)
        {
            _orgEngine = orgEngine;
        }

        public PublicOrgInfoResult Handle(OrgRequest message)
        {
            var response = new PublicOrgInfoResult();
            // The empty second argument is passed as given for every request.
            var orgInfo = _orgEngine.InstGetInstPublicInfo(message.Id, "");
            if (orgInfo != null)
                response.OrgInfo = orgInfo;
            else
                response.SetError(Contracts.Result.Errors.ErrorType.Logical,
                    "Organization information not found");

            return response;
        }
    }
}
