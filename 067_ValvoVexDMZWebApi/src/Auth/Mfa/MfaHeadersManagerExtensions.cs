/*
 * Carries MFA failure details through a shared OWIN header dictionary, using internal-named
 * headers as the channel. One side calls a Set method to add a status code, an error and a
 * description, plus an access code in the required case. The other side checks with the matching
 * Contains method, then calls the Get method, which copies the values into a DTO and removes the
 * headers. The two flows share the error and description headers and differ only in their
 * error-code header, so each Contains method looks at that header alone.
 */
using Microsoft.Owin;
using System.Net;

namespace ValvoVex.DMZ.WebApi.Auth.Mfa
{
    public static class MfaHeadersManagerExtensions
    {
        /// <summary>
        /// The error-code header marks which flow is present; the error and description headers
        /// below are shared by both flows.
        /// </summary>
        private const string ERROR_CODE_MFA_REQUIRED_HEADER_NAME = "INTERNAL_MFA_REQUIRED_ERROR_CODE";
        private const string ERROR_CODE_MFA_SETUP_REQUIRED_HEADER_NAME = "INTERNAL_MFA_SETUP_REQUIRED_ERROR_CODE";
        private const string ERROR_HEADER_NAME = "INTERNAL_MFA_ERROR";
        private const string ERROR_DESCRIPTION_HEADER_NAME = "INTERNAL_MFA_ERROR_DESCRIPTION";
        private const string MFA_ACCESS_CODE_HEADER_NAME = "INTERNAL_MFA_ACCESS_CODE";

        public static void SetMfaRequiredHeaders(this IHeaderDictionary headers, HttpStatusCode statusCode, string error, string errorDescription, string mfaAccessToken)
        {
            // The status is stored as its number in text, so HttpStatusCode.Unauthorized becomes
            // "401".
            headers.Add(ERROR_CODE_MFA_REQUIRED_HEADER_NAME, new[] { ((int)statusCode).ToString() });
            headers.Add(ERROR_HEADER_NAME, new[] { error });
            headers.Add(ERROR_DESCRIPTION_HEADER_NAME, new[] { errorDescription });
            headers.Add(MFA_ACCESS_CODE_HEADER_NAME, new[] { mfaAccessToken });
        }

        public static bool ContainsMfaRequiredHeaders(this IHeaderDictionary headers)
        {
            return headers.ContainsKey(ERROR_CODE_MFA_REQUIRED_HEADER_NAME);
        }

        public static MfaRequiredHeadersDto GetMfaRequiredHeadersValue(this IHeaderDictionary headers)
        {
            var retVal = new MfaRequiredHeadersDto
            {
                ErrorCode = headers.Get(ERROR_CODE_MFA_REQUIRED_HEADER_NAME),
                Error = headers.Get(ERROR_HEADER_NAME),
                ErrorDescription = headers.Get(ERROR_DESCRIPTION_HEADER_NAME),
                MfaAccessCode = headers.Get(MFA_ACCESS_CODE_HEADER_NAME)
            };
            // Removing after reading means a second Get returns nulls and
            // ContainsMfaRequiredHeaders then returns false.
            headers.Remove(ERROR_CODE_MFA_REQUIRED_HEADER_NAME);
            headers.Remove(ERROR_HEADER_NAME);
            headers.Remove(ERROR_DESCRIPTION_HEADER_NAME);
            headers.Remove(MFA_ACCESS_CODE_HEADER_NAME);

            return retVal;
        }

        /// <summary>
        /// No access-code header is written here, so this flow's DTO has none.
        /// </summary>
        public static void SetMfaSetupRequiredHeaders(this IHeaderDictionary headers, HttpStatusCode statusCode, string error, string errorDescription)
        {
            headers.Add(ERROR_CODE_MFA_SETUP_REQUIRED_HEADER_NAME, new[] { ((int)statusCode).ToString() });
            headers.Add(ERROR_HEADER_NAME, new[] { error });
            headers.Add(ERROR_DESCRIPTION_HEADER_NAME, new[] { errorDescription });
        }

        public static bool ContainsMfaSetupRequiredHeaders(this IHeaderDictionary headers)
        {
            return headers.ContainsKey(ERROR_CODE_MFA_SETUP_REQUIRED_HEADER_NAME);
        }

        public static MfaHeadersDto GetMfaSetupRequiredHeadersValue(this IHeaderDictionary headers)
        {
            var retVal = new MfaHeadersDto
            {
                ErrorCode = headers.Get(ERROR_CODE_MFA_SETUP_REQUIRED_HEADER_NAME),
                Error = headers.Get(ERROR_HEADER_NAME),
                ErrorDescription = headers.Get(ERROR_DESCRIPTION_HEADER_NAME)
            };
            // Only this flow's marker is removed, together with the shared error and description
            // headers.
            headers.Remove(ERROR_CODE_MFA_SETUP_REQUIRED_HEADER_NAME);
            headers.Remove(ERROR_HEADER_NAME);
            headers.Remove(ERROR_DESCRIPTION_HEADER_NAME);

            return retVal;
        }
    }
}
