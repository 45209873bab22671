/*
 * Passes sign-on error details through an OWIN header dictionary under internal header names.
 * Three cases are handled: security notice acceptance required, MFA required and MFA setup
 * required. Each case has a Set method that writes the common status, error and description
 * headers plus its own headers, a Contains method that tests for its marker header, and a Get
 * method that parses the values into a DTO and removes every header it read. GetValvovexError
 * checks the three markers in a fixed order and returns the first match, or null. Complex values
 * travel as JSON strings and error codes as decimal strings.
 */
using System.Net;
using Microsoft.Owin;
using Newtonsoft.Json;

namespace ValvoVex.DMZ.WebApi.Auth.Signon.ErrorHeaders
{
    public static class SignonHeadersManagerExtensions
    {
        /// <summary>
        /// Each name is the key a Set method writes and the matching Get method reads back, so
        /// renaming one changes both sides.
        /// </summary>
        private const string ERROR_CODE_SECURITY_NOTICE_ACCEPT_REQUIRED_HEADER_NAME = "INTERNAL_ERROR_CODE_HEADER_NAME";
        private const string ERROR_CODE_MFA_REQUIRED_HEADER_NAME = "INTERNAL_MFA_REQUIRED_ERROR_CODE";
        private const string ERROR_CODE_MFA_SETUP_REQUIRED_HEADER_NAME = "INTERNAL_MFA_SETUP_REQUIRED_ERROR_CODE";
        private const string MFA_ACCESS_CODE_HEADER_NAME = "INTERNAL_MFA_ACCESS_CODE";
        private const string MFA_SUPPORTED_METHODS_HEADER_NAME = "INTERNAL_MFA_SUPPORTED_METHODS_HEADER_NAME";
        private const string USER_INFO_HEADER_NAME = "INTERNAL_USER_INFO_HEADER_NAME";
        private const string ERROR_STATUS_HEADER_NAME = "INTERNAL_ERROR_STATUS";
        private const string ERROR_HEADER_NAME = "INTERNAL_ERROR";
        private const string ERROR_DESCRIPTION_HEADER_NAME = "INTERNAL_ERROR_DESCRIPTION";
        #region MfaRequired

        public static void SetMfaRequiredHeaders(
            this IHeaderDictionary headers,
            HttpStatusCode statusCode,
            int errorCode,
            string error,
            string errorDescription,
            string mfaAccessToken,
            MfaSupportedMethodsHeaderDto mfaSupportedMethodsHeader,
            SignonUserInfoHeaderDto signonUserInfo)
        {
            // The header dictionary's Add throws on an existing key, so two Set methods on one
            // dictionary fail on the shared common headers.
            AddCommonHeaders(headers, statusCode, error, errorDescription);
            headers.Add(ERROR_CODE_MFA_REQUIRED_HEADER_NAME, new[] { errorCode.ToString() });
            headers.Add(MFA_ACCESS_CODE_HEADER_NAME, new[] { mfaAccessToken });
            // Both DTOs travel as JSON; a null DTO is written as the text null and read back as
            // null.
            headers.Add(MFA_SUPPORTED_METHODS_HEADER_NAME, new[] { JsonConvert.SerializeObject(mfaSupportedMethodsHeader) });
            headers.Add(USER_INFO_HEADER_NAME, new[] { JsonConvert.SerializeObject(signonUserInfo) });
        }

        public static bool ContainsMfaRequiredHeaders(this IHeaderDictionary headers)
        {
            // The code header alone is taken to mean the whole MFA-required set is present.
            return headers.ContainsKey(ERROR_CODE_MFA_REQUIRED_HEADER_NAME);
        }

        public static MfaRequiredHeadersDto GetMfaRequiredHeadersValue(this IHeaderDictionary headers)
        {
            // int.Parse throws if the code header is missing or not a number; Get joins repeated
            // values with commas, which also fails to parse.
            var rez = new MfaRequiredHeadersDto
            {
                ErrorCode = int.Parse(headers.Get(ERROR_CODE_MFA_REQUIRED_HEADER_NAME)),
                MfaAccessCode = headers.Get(MFA_ACCESS_CODE_HEADER_NAME),
                MfaSupportedMethodsHeader = JsonConvert.DeserializeObject<MfaSupportedMethodsHeaderDto>(headers.Get(MFA_SUPPORTED_METHODS_HEADER_NAME)),
                SignonUserInfoHeader = JsonConvert.DeserializeObject<SignonUserInfoHeaderDto>(headers.Get(USER_INFO_HEADER_NAME)),
            };

            // Common values must be read before removal; if these two calls were swapped,
            // ErrorStatus, Error and ErrorDescription would all be null.
            GetCommonHeaders(headers, rez);
            RemoveCommonHeaders(headers);

            // With its marker removed, a later GetValvovexError on the same dictionary no longer
            // finds this case.
            headers.Remove(ERROR_CODE_MFA_REQUIRED_HEADER_NAME);
            headers.Remove(MFA_ACCESS_CODE_HEADER_NAME);
            headers.Remove(MFA_SUPPORTED_METHODS_HEADER_NAME);
            headers.Remove(USER_INFO_HEADER_NAME);

            return rez;
        }

        #endregion

        #region MfaSetupRequired

        public static void SetMfaSetupRequiredHeaders(
            this IHeaderDictionary headers,
            HttpStatusCode statusCode,
            int errorCode,
            string error,
            string errorDescription)
        {
            // This case adds only the common headers and its code, with no access token or user
            // info.
            AddCommonHeaders(headers, statusCode, error, errorDescription);

            headers.Add(ERROR_CODE_MFA_SETUP_REQUIRED_HEADER_NAME, new[] { errorCode.ToString() });
        }

        public static bool ContainsMfaSetupRequiredHeaders(this IHeaderDictionary headers)
        {
            return headers.ContainsKey(ERROR_CODE_MFA_SETUP_REQUIRED_HEADER_NAME);
        }

        public static SignonErrorHeadersDto GetMfaSetupRequiredHeadersValue(this IHeaderDictionary headers)
        {
            // The setup case returns the base SignonErrorHeadersDto, having no fields beyond the
            // code and common values.
            var rez = new SignonErrorHeadersDto
            {
                ErrorCode = int.Parse(headers.Get(ERROR_CODE_MFA_SETUP_REQUIRED_HEADER_NAME))
            };

            GetCommonHeaders(headers, rez);
            RemoveCommonHeaders(headers);

            headers.Remove(ERROR_CODE_MFA_SETUP_REQUIRED_HEADER_NAME);

            return rez;
        }

        #endregion

        #region SecurityNoticeAcceptRequired

        public static void SetSecurityNoticeAcceptRequiredHeaders(
            this IHeaderDictionary headers,
            HttpStatusCode statusCode,
            int errorCode,
            string error,
            string errorDescription,
            string mfaAccessToken,
            SignonUserInfoHeaderDto signonUserInfo)
        {
            AddCommonHeaders(headers, statusCode, error, errorDescription);
            // Shares the MFA access-code header with the MFA-required case.
            headers.Add(MFA_ACCESS_CODE_HEADER_NAME, new[] { mfaAccessToken });
            headers.Add(ERROR_CODE_SECURITY_NOTICE_ACCEPT_REQUIRED_HEADER_NAME, new[] { errorCode.ToString() });
            headers.Add(USER_INFO_HEADER_NAME, new[] { JsonConvert.SerializeObject(signonUserInfo) });
        }

        public static bool ContainsSecurityNoticeAcceptRequiredHeaders(this IHeaderDictionary headers)
        {
            return headers.ContainsKey(ERROR_CODE_SECURITY_NOTICE_ACCEPT_REQUIRED_HEADER_NAME);
        }

        public static SecurityNoticeAcceptRequiredErrorHeadersDto GetSecurityNoticeAcceptRequiredHeadersValue(this IHeaderDictionary headers)
        {
            var rez = new SecurityNoticeAcceptRequiredErrorHeadersDto
            {
                ErrorCode = int.Parse(headers.Get(ERROR_CODE_SECURITY_NOTICE_ACCEPT_REQUIRED_HEADER_NAME)),
                MfaAccessCode = headers.Get(MFA_ACCESS_CODE_HEADER_NAME),
                SignonUserInfoHeader = JsonConvert.DeserializeObject<SignonUserInfoHeaderDto>(headers.Get(USER_INFO_HEADER_NAME)),
            };

            GetCommonHeaders(headers, rez);
            RemoveCommonHeaders(headers);

            headers.Remove(MFA_ACCESS_CODE_HEADER_NAME);
            headers.Remove(ERROR_CODE_SECURITY_NOTICE_ACCEPT_REQUIRED_HEADER_NAME);
            headers.Remove(USER_INFO_HEADER_NAME);

            return rez;
        }
        #endregion

        /// <summary>
        /// Checks security notice first, then MFA required, then MFA setup required; the first
        /// marker found decides the DTO type, and null means none is present.
        /// </summary>
        public static SignonErrorHeadersDto GetValvovexError(this IHeaderDictionary headers)
        {
            if (ContainsSecurityNoticeAcceptRequiredHeaders(headers))
            {
                return GetSecurityNoticeAcceptRequiredHeadersValue(headers);
            }

            if (ContainsMfaRequiredHeaders(headers))
            {
                return GetMfaRequiredHeadersValue(headers);
            }

            if (ContainsMfaSetupRequiredHeaders(headers))
            {
                return GetMfaSetupRequiredHeadersValue(headers);
            }

            return null;
        }

        private static void GetCommonHeaders(IHeaderDictionary headers, SignonErrorHeadersDto data)
        {
            data.ErrorStatus = headers.Get(ERROR_STATUS_HEADER_NAME);
            data.Error = headers.Get(ERROR_HEADER_NAME);
            data.ErrorDescription = headers.Get(ERROR_DESCRIPTION_HEADER_NAME);
        }

        private static void AddCommonHeaders(IHeaderDictionary headers, HttpStatusCode statusCode, string error, string errorDescription)
        {
            // The status is stored as its numeric code, so HttpStatusCode.Unauthorized becomes
            // "401".
            headers.Add(ERROR_STATUS_HEADER_NAME, new[] { ((int)statusCode).ToString() });
            headers.Add(ERROR_HEADER_NAME, new[] { error });
            headers.Add(ERROR_DESCRIPTION_HEADER_NAME, new[] { errorDescription });
        }

        private static void RemoveCommonHeaders(IHeaderDictionary headers)
        {
            headers.Remove(ERROR_STATUS_HEADER_NAME);
            headers.Remove(ERROR_HEADER_NAME);
            headers.Remove(ERROR_DESCRIPTION_HEADER_NAME);
        }
    }
}
