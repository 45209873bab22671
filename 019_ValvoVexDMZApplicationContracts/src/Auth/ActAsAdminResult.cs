/*
 * Result type that adds an ActAsAdminDto payload to the error-carrying HasErrorResult base.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Auth
{
    public class ActAsAdminResult : HasErrorResult
    {
        public ActAsAdminDto ActAsAdmin { get; set; }
    }
}
