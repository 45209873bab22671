namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Members the machine interface (068 SILMachine) calls that are not built yet: each one fails
    /// plainly with NotSupportedException, which the dispatcher answers as an error.
    /// </summary>
    public partial class SILFileEngine
    {
        public object FileINLISTReadBuffer(params object[] args) => throw new System.NotSupportedException("SILFileEngine.FileINLISTReadBuffer is not built yet");

    }
}
