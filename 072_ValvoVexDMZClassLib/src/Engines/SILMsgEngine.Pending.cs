namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Members the machine interface (068 SILMachine) calls that are not built yet: each one fails
    /// plainly with NotSupportedException, which the dispatcher answers as an error.
    /// </summary>
    public partial class SILMsgEngine
    {
        public object MsgCountNew(params object[] args) => throw new System.NotSupportedException("SILMsgEngine.MsgCountNew is not built yet");

        public object MsgCurrentUserCanAccessMessage(params object[] args) => throw new System.NotSupportedException("SILMsgEngine.MsgCurrentUserCanAccessMessage is not built yet");

        public object MsgGetDraftTemplate(params object[] args) => throw new System.NotSupportedException("SILMsgEngine.MsgGetDraftTemplate is not built yet");

        public object MsgGetGuestAccessCodeFromEmailMsgID(params object[] args) => throw new System.NotSupportedException("SILMsgEngine.MsgGetGuestAccessCodeFromEmailMsgID is not built yet");

        public object MsgGetMessage(params object[] args) => throw new System.NotSupportedException("SILMsgEngine.MsgGetMessage is not built yet");

        public object MsgGetMessageForGuestXml(params object[] args) => throw new System.NotSupportedException("SILMsgEngine.MsgGetMessageForGuestXml is not built yet");

        public object MsgGetNewPackageNotification(params object[] args) => throw new System.NotSupportedException("SILMsgEngine.MsgGetNewPackageNotification is not built yet");

        public object MsgGetRecipientListFromString(params object[] args) => throw new System.NotSupportedException("SILMsgEngine.MsgGetRecipientListFromString is not built yet");

        public object MsgGetSendAsUserXML(params object[] args) => throw new System.NotSupportedException("SILMsgEngine.MsgGetSendAsUserXML is not built yet");

        public object MsgGetSendReceiptXML(params object[] args) => throw new System.NotSupportedException("SILMsgEngine.MsgGetSendReceiptXML is not built yet");

        public object MsgINLISTDelete(params object[] args) => throw new System.NotSupportedException("SILMsgEngine.MsgINLISTDelete is not built yet");

        public object MsgINLISTTrash(params object[] args) => throw new System.NotSupportedException("SILMsgEngine.MsgINLISTTrash is not built yet");

        public object MsgListNew(params object[] args) => throw new System.NotSupportedException("SILMsgEngine.MsgListNew is not built yet");

        public object MsgMakeGuestFileValidationCode(params object[] args) => throw new System.NotSupportedException("SILMsgEngine.MsgMakeGuestFileValidationCode is not built yet");

        public object MsgMove(params object[] args) => throw new System.NotSupportedException("SILMsgEngine.MsgMove is not built yet");

        public object MsgPost(params object[] args) => throw new System.NotSupportedException("SILMsgEngine.MsgPost is not built yet");

        public object MsgPostForGuest(params object[] args) => throw new System.NotSupportedException("SILMsgEngine.MsgPostForGuest is not built yet");

        public object MsgSaveToTempFile(params object[] args) => throw new System.NotSupportedException("SILMsgEngine.MsgSaveToTempFile is not built yet");

        public object MsgUserLookup(params object[] args) => throw new System.NotSupportedException("SILMsgEngine.MsgUserLookup is not built yet");
    }
}
