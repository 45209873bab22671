namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Members the machine interface (068 SILMachine) calls that are not built yet: each one fails
    /// plainly with NotSupportedException, which the dispatcher answers as an error.
    /// </summary>
    public partial class CleanedMessage
    {
        public object IsSafe(params object[] args) => throw new System.NotSupportedException("CleanedMessage.IsSafe is not built yet");

        public object Value(params object[] args) => throw new System.NotSupportedException("CleanedMessage.Value is not built yet");
    }
}
