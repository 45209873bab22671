namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Members the machine interface (068 SILMachine) calls that are not built yet: each one fails
    /// plainly with NotSupportedException, which the dispatcher answers as an error.
    /// </summary>
    public partial class SILUserEngine
    {
        public object MsgUserListXML(params object[] args) => throw new System.NotSupportedException("SILUserEngine.MsgUserListXML is not built yet");

        public object UserAddAddrBookEntry(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserAddAddrBookEntry is not built yet");

        public object UserCertImportFromString(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserCertImportFromString is not built yet");

        public object UserChangeDetails(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserChangeDetails is not built yet");

        public object UserChangeEmail(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserChangeEmail is not built yet");

        public object UserCheckClientCert(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserCheckClientCert is not built yet");

        public object UserDeleteAddrBookEntry(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserDeleteAddrBookEntry is not built yet");

        public object UserDeletePasswordChangeConfirmation(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserDeletePasswordChangeConfirmation is not built yet");

        public object UserGetCertKeyDetails(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserGetCertKeyDetails is not built yet");

        public object UserGetHomeFolder(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserGetHomeFolder is not built yet");

        public object UserGetHomeFolderID(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserGetHomeFolderID is not built yet");

        public object UserGetListOfUsersWithEmailAddress(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserGetListOfUsersWithEmailAddress is not built yet");

        public object UserGetMsgSettingsXML(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserGetMsgSettingsXML is not built yet");

        public object UserKeyAdd(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserKeyAdd is not built yet");

        public object UserListAddressBook(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserListAddressBook is not built yet");

        public object UserListMemberGroupsXml(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserListMemberGroupsXml is not built yet");

        public object UserListNotMemberGroups(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserListNotMemberGroups is not built yet");

        public object UserListUserAddressBookXML(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserListUserAddressBookXML is not built yet");

        public object UserProcessPassChangeRequest(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserProcessPassChangeRequest is not built yet");

        public object UserSendImmediateWelcomeMessage(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserSendImmediateWelcomeMessage is not built yet");

        public object UserSetMsgSettings(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserSetMsgSettings is not built yet");

        public object UserTempAddToMyGroups(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserTempAddToMyGroups is not built yet");
    }
}
