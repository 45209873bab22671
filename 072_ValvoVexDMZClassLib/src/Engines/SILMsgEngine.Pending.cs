namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Members the machine interface (068 SILMachine) calls that are not built yet: each one fails
    /// plainly with NotSupportedException, which the dispatcher answers as an error.
    /// </summary>
    public partial class SILMsgEngine
    {
        public object MsgGetGuestAccessCodeFromEmailMsgID(params object[] args) => throw new System.NotSupportedException("SILMsgEngine.MsgGetGuestAccessCodeFromEmailMsgID is not built yet");

        public object MsgGetMessageForGuestXml(params object[] args) => throw new System.NotSupportedException("SILMsgEngine.MsgGetMessageForGuestXml is not built yet");

        public object MsgMakeGuestFileValidationCode(params object[] args) => throw new System.NotSupportedException("SILMsgEngine.MsgMakeGuestFileValidationCode is not built yet");

        public object MsgPostForGuest(params object[] args) => throw new System.NotSupportedException("SILMsgEngine.MsgPostForGuest is not built yet");
    }
}
