using System;
using System.Data;
using System.Globalization;
using System.Text;
using OtpNet;
using ValvoVex.DMZ.Core.Cryptography;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Multi-factor sign-on of the current user, as the REST API's token grants ask for it. The
    /// organization's row says which methods it offers (institutions.MFAAvailableMethods: 1
    /// authenticator, 2 e-mail), whether it requires a second factor (MFARequired) and whether a
    /// device may be trusted (MFAAllowTrustDevice); the user's row holds the authenticator's shared
    /// secret (users.MFAAuthenticatorSS, Base32, plain or encrypted with the organization's key) and
    /// whether e-mailed codes are set up (users.MFAEmail). A code counts once (userusedmfacodes).
    /// </summary>
    public partial class SILCurrentUser
    {
        public const int MFA_METHOD_AUTHENTICATOR = 1;
        public const int MFA_METHOD_EMAIL = 2;
        /// <summary>Error of a sign-on that needs a (valid) second factor.</summary>
        public const int ERR_MFA_REQUIRED = 2028;
        /// <summary>Error of a sign-on whose organization requires a second factor the user has not set up.</summary>
        public const int ERR_MFA_SETUP_REQUIRED = 2029;
        /// <summary>Session values of the code mailed by SILEngine.SendMFAVerificationCodeNotification.</summary>
        internal const string SESSION_MFA_EMAIL_CODE = "MFAEmailCode";
        internal const string SESSION_MFA_EMAIL_CODE_STAMP = "MFAEmailCodeStamp";
        /// <summary>How long a mailed code is valid (024 keeps used codes a little longer).</summary>
        internal static readonly TimeSpan MfaEmailCodeLifetime = TimeSpan.FromMinutes(10);

        public bool IsMFAEnabled() => IsMFAAuthenticatorEnabled() || IsMFAEmailEnabled();

        public bool IsMFAAuthenticatorEnabled() => (ToInt(Inst["MFAAvailableMethods"]) & MFA_METHOD_AUTHENTICATOR) != 0 && AuthenticatorSecret().Length > 0;

        public bool IsMFAEmailEnabled() => IsMFAEmailAllowedByInst() && IsMFAEmailSetupCompleted();

        public bool IsMFAEmailAllowedByInst() => (ToInt(Inst["MFAAvailableMethods"]) & MFA_METHOD_EMAIL) != 0;

        public bool IsMFAEmailSetupCompleted() => ToInt(UserValue("MFAEmail")) != 0;

        public bool HasEmail() => !string.IsNullOrEmpty(Email);

        /// <summary>
        /// The second factor of a sign-on: passes for a user without multi-factor sign-on (2029 when
        /// the organization requires it), with a device the user trusts, or with a valid code that
        /// was not used before (the authenticator's time-based code or the mailed one), which then
        /// counts as used. Otherwise 2028.
        /// </summary>
        public bool CheckMFA(string mfaCode, string trustDeviceToken)
        {
            if (!IsMFAEnabled())
            {
                if (ToInt(Inst["MFARequired"]) == 0)
                    return true;
                ErrorCode = ERR_MFA_SETUP_REQUIRED;
                ErrorDescription = "Multi-factor sign-on must be set up";
                return false;
            }
            if (IsTrustedDevice(trustDeviceToken))
                return true;
            string code = (mfaCode ?? string.Empty).Trim();
            bool valid = code.Length > 0 && !IsUsedMFACode(code) && (IsAuthenticatorCode(code) || IsMailedCode(code));
            if (!valid)
            {
                ErrorCode = ERR_MFA_REQUIRED;
                ErrorDescription = "A valid multi-factor sign-on code is required";
                return false;
            }
            m_globs.objWrap.DoUpdateQuery("INSERT INTO userusedmfacodes (InstID, Username, UsedStamp, MFACode) VALUES (@i, @u, @now, @c)",
                Parms("@i", InstID, "@u", Username, "@now", DateTime.Now, "@c", Encryption.EncryptBytesForDatabase(Encoding.UTF8.GetBytes(code), InstID, true)));
            return true;
        }

        private string UserValue(string column)
        {
            if (m_userRow == null || !string.Equals(SILDBWrap.MakeNonNull(m_userRow["Username"]), Username, StringComparison.OrdinalIgnoreCase))
            {
                DataTable t = Query("SELECT * FROM users WHERE Username=@u", Parms("@u", Username));
                m_userRow = t != null && t.Rows.Count > 0 ? t.Rows[0] : null;
            }
            return m_userRow == null || !m_userRow.Table.Columns.Contains(column) ? string.Empty : SILDBWrap.MakeNonNull(m_userRow[column]);
        }

        private string AuthenticatorSecret() => m_globs.objUtility.DBFieldDecryptByOrg(UserValue("MFAAuthenticatorSS"), InstID).Replace(" ", string.Empty);

        private bool IsAuthenticatorCode(string code)
        {
            if (!IsMFAAuthenticatorEnabled())
                return false;
            var totp = new Totp(Base32Encoding.ToBytes(AuthenticatorSecret()));
            return totp.VerifyTotp(code, out long step, VerificationWindow.RfcSpecifiedNetworkDelay);
        }

        private bool IsMailedCode(string code)
        {
            string sent = m_globs.objSession?.GetValue(SESSION_MFA_EMAIL_CODE) ?? string.Empty;
            return IsMFAEmailEnabled() && sent.Length > 0 && sent == code
                && DateTime.TryParse(m_globs.objSession.GetValue(SESSION_MFA_EMAIL_CODE_STAMP), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out DateTime sentAt)
                && DateTime.Now - sentAt < MfaEmailCodeLifetime;
        }

        private bool IsUsedMFACode(string code)
        {
            DataTable used = Query("SELECT MFACode FROM userusedmfacodes WHERE Username=@u", Parms("@u", Username));
            if (used == null)
                return true;
            foreach (DataRow r in used.Rows)
                if (m_globs.objUtility.DBFieldDecryptByOrg(SILDBWrap.MakeNonNull(r["MFACode"]), InstID) == code)
                    return true;
            return false;
        }

        private bool IsTrustedDevice(string token)
        {
            if (string.IsNullOrEmpty(token) || ToInt(Inst["MFAAllowTrustDevice"]) == 0)
                return false;
            DataTable t = Query("SELECT ID FROM usermfatrusteddevices WHERE Username=@u AND Token=@t AND ExpireStamp>@now",
                Parms("@u", Username, "@t", token, "@now", DateTime.Now));
            return t != null && t.Rows.Count > 0;
        }
    }
}
