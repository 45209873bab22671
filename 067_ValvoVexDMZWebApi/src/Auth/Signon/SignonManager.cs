using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.WebApi.Auth.Signon.ErrorHeaders;

namespace ValvoVex.DMZ.WebApi.Auth.Signon
{
    /// <summary>
    /// Signs on the token grants through the user object of the request's globals. On failure the
    /// user object's ErrorCode and ErrorDescription tell why (2028: a multi-factor code is needed).
    /// </summary>
    public class SignonManager : ISignonManager
    {
        /// <summary>Interface code of REST API sessions (as the session grant acts with).</summary>
        private const int REST_API_INTERFACE = 6;
        private const string CODE_SEPARATOR = "!@#";

        public bool DoSignon(SignonInfoDto signonInfo, SILGlobals globals, bool checkMfa = true, bool promptMfa = true, bool checkAcceptSecurityNotice = true)
        {
            if (signonInfo.SessionId != null)
            {
                globals.objSession = signonInfo.SessionId;
            }
            if (!string.IsNullOrEmpty(signonInfo.OrgId))
            {
                globals.GetOrgID(signonInfo.OrgId);
            }

            if (!globals.objUser.SignonWithCredentials(signonInfo.LoginName, signonInfo.Password, false, globals.OrgID, string.Empty,
                    REST_API_INTERFACE, 0, mfaCode: globals.MFACode ?? string.Empty))
            {
                return false;
            }

            // A user with multi-factor sign-on passes with a valid unused code or a device it trusts
            // (2028 without; 2029 when the organization requires it and the user has none set up).
            if (checkMfa && !globals.objUser.CheckMFA(globals.MFACode, signonInfo.MfaTrustDeviceToken))
            {
                globals.objUser.RemoveSession();
                globals.objUser.ErrorDescription = globals.objI11N.GetMsg(
                    globals.objUser.ErrorCode == SignonErrorCode.MfaSetupRequired ? 90522 : string.IsNullOrEmpty(globals.MFACode) ? 90507 : 90508);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Signs on with an authorization code of the deep-link sign-on: the URL-token-decoded code
        /// is "code challenge!@#login name!@#expiry!@#nonce" encrypted with the organization's key.
        /// The code must not have expired and the SHA-256 of the verifier (base64url) must be the
        /// challenge.
        /// </summary>
        public bool DoCodeSignon(SignonInfoDto signonInfoDto, SILGlobals globals, string code, string codeVerifier)
        {
            int.TryParse(signonInfoDto.OrgId, NumberStyles.Integer, CultureInfo.InvariantCulture, out int orgId);
            string[] parts = null;
            if (!string.IsNullOrEmpty(code) && code.StartsWith(SILUtility.DB_CRYPT_FIELD_PREFIX, StringComparison.Ordinal))
            {
                try
                {
                    string plain = globals.objUtility.DBFieldDecryptByOrg(code, orgId);
                    parts = plain.Split(new[] { CODE_SEPARATOR }, StringSplitOptions.None);
                }
                catch (Exception ex)
                {
                    globals.objDebug.Log(LogLev.Warning, "SignonManager.DoCodeSignon: the code cannot be read: " + ex.Message);
                }
            }

            if (parts == null || parts.Length != 4)
            {
                return Refuse(globals);
            }
            if (!DateTime.TryParse(parts[2], out DateTime expiration) || expiration < DateTime.Now)
            {
                return Refuse(globals);
            }
            if (!string.Equals(MakeS256Challenge(codeVerifier), parts[0], StringComparison.Ordinal))
            {
                return Refuse(globals);
            }

            string username = FindUsername(globals, parts[1], orgId);
            if (string.IsNullOrEmpty(username) || !globals.objUser.ActAs(username, orgId.ToString(CultureInfo.InvariantCulture), REST_API_INTERFACE, 0))
            {
                return Refuse(globals);
            }
            globals.objUser.InsertSession(REST_API_INTERFACE, parts[1], string.Empty, null);
            return true;
        }

        private static bool Refuse(SILGlobals globals)
        {
            globals.objUser.ErrorDescription = globals.objI11N.GetMsg(20006);
            return false;
        }

        private static string MakeS256Challenge(string codeVerifier)
        {
            using (var sha = SHA256.Create())
            {
                byte[] hash = sha.ComputeHash(Encoding.ASCII.GetBytes(codeVerifier ?? string.Empty));
                return Convert.ToBase64String(hash).TrimEnd('=').Replace('+', '-').Replace('/', '_');
            }
        }

        private static string FindUsername(SILGlobals globals, string loginName, int orgId)
        {
            var parameters = new Dictionary<string, object> { { "@l", loginName }, { "@i", orgId } };
            DataSet ds = globals.objWrap.Connection?.DoRead_DS("SELECT Username FROM users WHERE LoginName=@l AND InstID=@i AND Deleted=0", parameters, out string reason);
            if (ds == null || ds.Tables.Count == 0 || ds.Tables[0].Rows.Count != 1)
            {
                return null;
            }
            return SILDBWrap.MakeNonNull(ds.Tables[0].Rows[0]["Username"]);
        }
    }
}
