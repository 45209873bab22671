/*
 * Carries multi-factor authentication outcomes through an OWIN pipeline as four custom headers.
 * SetMfaHeaders writes the status code, error, description and access code under fixed names.
 * ContainsMfaHeaders detects them by the status-code header alone. GetMfaHeadersValue reads all
 * four into an MfaHeadersDto and then deletes them, so each set of headers can be read only once.
 */
using System.Net;

using Microsoft.Owin;

namespace ValvoVex.DMZ.WebApi.Auth
{
    public class MfaHeadersDto
    {
        public string ErrorCode { get; set; }
        public string Error { get; set; }
        public string ErrorDescription { get; set; }
        public string MfaAccessCode { get; set; }

        /// <summary>
        /// ErrorCode is left out of the returned anonymous object, so only Error, ErrorDescription
        /// and MfaAccessCode appear in it.
        /// </summary>
        public object ToJson()
        {
            return new
            {
                Error,
                ErrorDescription,
                MfaAccessCode
            };
        }
    }

    public static class MfaHeadersManagerExtensions
    {
        private const string ERROR_CODE_HEADER_NAME = "INTERNAL_MFA_ERROR_CODE";
        private const string ERROR_HEADER_NAME = "INTERNAL_MFA_ERROR";
        private const string ERROR_DESCRIPTION_HEADER_NAME = "INTERNAL_MFA_ERROR_DESCRIPTION";
        private const string MFA_ACCESS_CODE_HEADER_NAME = "INTERNAL_MFA_ACCESS_CODE";

        public static void SetMfaHeaders(this IHeaderDictionary headers, HttpStatusCode statusCode, string error, string errorDescription, string mfaAccessToken)
        {
            // The status is stored as its numeric value, so HttpStatusCode.Unauthorized becomes
            // "401".
            headers.Add(ERROR_CODE_HEADER_NAME, new[] { ((int) statusCode).ToString() });
            headers.Add(ERROR_HEADER_NAME, new[] { error });
            headers.Add(ERROR_DESCRIPTION_HEADER_NAME, new[] { errorDescription });
            headers.Add(MFA_ACCESS_CODE_HEADER_NAME, new[] { mfaAccessToken });
        }

        public static bool ContainsMfaHeaders(this IHeaderDictionary headers)
        {
            // Only the status-code header is checked, so a dictionary holding just the other three
            // headers reports false.
            return headers.ContainsKey(ERROR_CODE_HEADER_NAME);
        }

        public static MfaHeadersDto GetMfaHeadersValue(this IHeaderDictionary headers)
        {
            var mfaResult = new MfaHeadersDto
            {
                ErrorCode = headers.Get(ERROR_CODE_HEADER_NAME),
                Error = headers.Get(ERROR_HEADER_NAME),
                ErrorDescription = headers.Get(ERROR_DESCRIPTION_HEADER_NAME),
                MfaAccessCode = headers.Get(MFA_ACCESS_CODE_HEADER_NAME),
            };
            
            // Removing the headers after reading them makes ContainsMfaHeaders return false
            // afterwards, and a repeated call finds no values.
            headers.Remove(ERROR_CODE_HEADER_NAME);
            headers.Remove(ERROR_HEADER_NAME);
            headers.Remove(ERROR_DESCRIPTION_HEADER_NAME);
            headers.Remove(MFA_ACCESS_CODE_HEADER_NAME);

            return mfaResult;
        }
    }
}
