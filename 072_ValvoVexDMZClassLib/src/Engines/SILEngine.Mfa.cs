using System;
using System.Globalization;
using System.Net.Mail;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    public partial class SILEngine
    {
        /// <summary>
        /// Mails the current user a new six-digit multi-factor verification code through the mail
        /// server of the settings, and keeps it in the sign-on's session, where the sign-on with
        /// the code finds it (SILCurrentUser.CheckMFA); a code mailed before is no longer taken.
        /// False when the mail cannot be sent (ErrorDescription says why).
        /// </summary>
        public bool SendMFAVerificationCodeNotification(bool resend)
        {
            ClearError();
            var session = m_globs.objSession;
            string code = Core.Cryptography.RNG.GenerateRandomInt(1000000).ToString("D6", CultureInfo.InvariantCulture);
            string from = m_globs.objUser.InstFormResponseEmail;
            if (!SILUtility.isValidEmail(from))
                from = RegUtility.GetSILRegValueDef("EmailAddrAutomation", "automation@localhost");
            string body = "Your verification code is " + code + ". It is valid for " +
                SILCurrentUser.MfaEmailCodeLifetime.TotalMinutes.ToString(CultureInfo.InvariantCulture) + " minutes.";
            if (m_globs.objUtility.SendEmail(session.SessionId, m_globs.objUser.Email, new MailAddress(from), "Verification code", body) != (int)ErrLev.eSuccess)
            {
                SetError(ERR_SMTP_SEND, "The verification code was not sent to " + m_globs.objUser.Email);
                return false;
            }
            session.SetValue(SILCurrentUser.SESSION_MFA_EMAIL_CODE, code);
            session.SetValue(SILCurrentUser.SESSION_MFA_EMAIL_CODE_STAMP, DateTime.Now.ToString("o", CultureInfo.InvariantCulture));
            return true;
        }
    }
}
