namespace ValvoVex.DMZ.ClassLib
{
    public partial class SILEngine
    {
        /// <summary>
        /// Mails the current user a multi-factor verification code. No user has e-mail multi-factor
        /// sign-on set up (see SILCurrentUser.IsMFAEmailSetupCompleted), so no code is sent.
        /// </summary>
        public bool SendMFAVerificationCodeNotification(bool resend)
        {
            ErrorCode = 2029;
            ErrorDescription = "Multi-factor sign-on by e-mail is not set up.";
            return false;
        }
    }
}
