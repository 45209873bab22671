using ValvoVex.DMZ.WebApi.Models.Auth;

namespace ValvoVex.DMZ.WebApi.Auth.Signon.ErrorHeaders
{
    public class MfaRequiredHeadersDto : SignonErrorHeadersDto
    {
        public string MfaAccessCode { get; set; }
        public MfaSupportedMethodsHeaderDto MfaSupportedMethodsHeader { get; set; }
        public SignonUserInfoHeaderDto SignonUserInfoHeader { get; set; }

        public override RequestTokenError GetErrorModel()
        {
            return new RequestTokenMfaError
            {
                Error = Error,
                ErrorCode = ErrorCode,
                ErrorDescription = ErrorDescription,
                MfaAccessToken = MfaAccessCode,
                MfaSupportedMethods = MfaSupportedMethodsHeader
            };
        }
    }
}
