/*
 * Holds MFA error details read back from headers and shapes part of them as a JSON body.
 */
namespace ValvoVex.DMZ.WebApi.Auth.Mfa
{
    public class MfaHeadersDto
    {
        public string ErrorCode { get; set; }

        public string Error { get; set; }

        public string ErrorDescription { get; set; }

        public virtual object ToJson()
        {
            // ErrorCode is left out of the JSON.
            return new { error = Error, errorDescription = ErrorDescription };
        }
    }
}
