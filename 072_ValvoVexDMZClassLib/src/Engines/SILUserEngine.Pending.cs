namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Members the machine interface (068 SILMachine) calls that are not built yet: each one fails
    /// plainly with NotSupportedException, which the dispatcher answers as an error.
    /// </summary>
    public partial class SILUserEngine
    {
        public object MsgUserListXML(params object[] args) => throw new System.NotSupportedException("SILUserEngine.MsgUserListXML is not built yet");

        public object UserCertImportFromString(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserCertImportFromString is not built yet");

        public object UserChangeDetails(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserChangeDetails is not built yet");

        public object UserCheckClientCert(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserCheckClientCert is not built yet");

        public object UserGetCertKeyDetails(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserGetCertKeyDetails is not built yet");

        public object UserGetListOfUsersWithEmailAddress(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserGetListOfUsersWithEmailAddress is not built yet");

        public object UserGetMsgSettingsXML(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserGetMsgSettingsXML is not built yet");

        public object UserKeyAdd(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserKeyAdd is not built yet");

        public object UserSendImmediateWelcomeMessage(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserSendImmediateWelcomeMessage is not built yet");

        public object UserSetMsgSettings(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserSetMsgSettings is not built yet");

        public object UserCertCreate(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserCertCreate is not built yet");
    }
}
