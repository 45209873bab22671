namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Members the machine interface (068 SILMachine) calls that are not built yet: each one fails
    /// plainly with NotSupportedException, which the dispatcher answers as an error.
    /// </summary>
    public partial class SILUserGroupEngine
    {
        public object UserGroupAddAddrBookEntry(params object[] args) => throw new System.NotSupportedException("SILUserGroupEngine.UserGroupAddAddrBookEntry is not built yet");

        public object UserGroupChangeSetting(params object[] args) => throw new System.NotSupportedException("SILUserGroupEngine.UserGroupChangeSetting is not built yet");

        public object UserGroupDelete(params object[] args) => throw new System.NotSupportedException("SILUserGroupEngine.UserGroupDelete is not built yet");

        public object UserGroupDeleteAddrBookEntry(params object[] args) => throw new System.NotSupportedException("SILUserGroupEngine.UserGroupDeleteAddrBookEntry is not built yet");

        public object UserGroupGetQuickDetails(params object[] args) => throw new System.NotSupportedException("SILUserGroupEngine.UserGroupGetQuickDetails is not built yet");

        public object UserGroupListMembersXml(params object[] args) => throw new System.NotSupportedException("SILUserGroupEngine.UserGroupListMembersXml is not built yet");

        public object UserGroupMemberMakeAdmin(params object[] args) => throw new System.NotSupportedException("SILUserGroupEngine.UserGroupMemberMakeAdmin is not built yet");

        public object UserGroupMemberMakeNotAdmin(params object[] args) => throw new System.NotSupportedException("SILUserGroupEngine.UserGroupMemberMakeNotAdmin is not built yet");
    }
}
