namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Members the machine interface (068 SILMachine) calls that are not built yet: each one fails
    /// plainly with NotSupportedException, which the dispatcher answers as an error.
    /// </summary>
    public partial class SILUserEngine
    {
        public object UserCertCreate(params object[] args) => throw new System.NotSupportedException("SILUserEngine.UserCertCreate is not built yet");
    }
}
