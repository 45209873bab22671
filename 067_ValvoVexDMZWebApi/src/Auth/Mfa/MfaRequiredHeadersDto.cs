/*
 * Extends the MFA error details with an access code, which ToJson adds beside error and
 * description.
 */
namespace ValvoVex.DMZ.WebApi.Auth.Mfa
{
    public class MfaRequiredHeadersDto : MfaHeadersDto
    {
        public string MfaAccessCode { get; set; }

        public override object ToJson()
        {
            return new { error = Error, errorDescription = ErrorDescription, mfaAccessCode = MfaAccessCode };
        }
    }
}
