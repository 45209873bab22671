namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Members the machine interface (068 SILMachine) calls that are not built yet: each one fails
    /// plainly with NotSupportedException, which the dispatcher answers as an error.
    /// </summary>
    public partial class SILUtility
    {
        public object MiscBitFieldToCharset(params object[] args) => throw new System.NotSupportedException("SILUtility.MiscBitFieldToCharset is not built yet");

        public object SplitUserlistEntry(params object[] args) => throw new System.NotSupportedException("SILUtility.SplitUserlistEntry is not built yet");

        public object isValidValueInRange(params object[] args) => throw new System.NotSupportedException("SILUtility.isValidValueInRange is not built yet");
    }
}
