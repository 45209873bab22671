using ValvoVex.DMZ.WebApi.Models.Auth;

namespace ValvoVex.DMZ.WebApi.Auth.Signon.ErrorHeaders
{
    /// <summary>
    /// A sign-on failure read back from the internal headers; GetErrorModel gives the token error
    /// body the client sees.
    /// </summary>
    public class SignonErrorHeadersDto
    {
        public int ErrorCode { get; set; }
        public string ErrorStatus { get; set; }
        public string Error { get; set; }
        public string ErrorDescription { get; set; }

        public virtual RequestTokenError GetErrorModel()
        {
            return new RequestTokenError
            {
                Error = Error,
                ErrorCode = ErrorCode,
                ErrorDescription = ErrorDescription
            };
        }
    }
}
