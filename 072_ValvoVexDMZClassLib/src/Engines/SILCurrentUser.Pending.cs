namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Members the machine interface (068 SILMachine) calls that are not built yet: each one fails
    /// plainly with NotSupportedException, which the dispatcher answers as an error.
    /// </summary>
    public partial class SILCurrentUser
    {
        public object ActAsGuestInInst(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.ActAsGuestInInst is not built yet");

        public object AllowedAtHost(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.AllowedAtHost is not built yet");

        public object DiscoverInstID(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.DiscoverInstID is not built yet");

        public object FTPCertPlusPW(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.FTPCertPlusPW is not built yet");

        public object FTPCertRequired(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.FTPCertRequired is not built yet");

        public object InstDefaultHomeFolderPath(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.InstDefaultHomeFolderPath is not built yet");

        public object InstDefaultOrgMaxDownloads(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.InstDefaultOrgMaxDownloads is not built yet");

        public object InstDefaultUserCustomMsgExpiration(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.InstDefaultUserCustomMsgExpiration is not built yet");

        public object InstEnforceMaxAttchDownloads(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.InstEnforceMaxAttchDownloads is not built yet");

        public object InstLangOrgDefault(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.InstLangOrgDefault is not built yet");

        public object InstMessagesCleanType(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.InstMessagesCleanType is not built yet");

        public object InstTempUserOpts(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.InstTempUserOpts is not built yet");

        public object IsAllowedFromInterface(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.IsAllowedFromInterface is not built yet");

        public object IsCurrentUser(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.IsCurrentUser is not built yet");

        public object IsGuestAllowedAtHost(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.IsGuestAllowedAtHost is not built yet");

        public object SSHCertPlusPW(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.SSHCertPlusPW is not built yet");

        public object SSHCertRequired(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.SSHCertRequired is not built yet");

        public object SetSendAsUserInfoIfNec(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.SetSendAsUserInfoIfNec is not built yet");

        public object SignonWithAuthenticator(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.SignonWithAuthenticator is not built yet");

        public object SysAdmin(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.SysAdmin is not built yet");
    }
}
