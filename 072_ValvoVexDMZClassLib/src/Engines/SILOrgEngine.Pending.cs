namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Members the machine interface (068 SILMachine) calls that are not built yet: each one fails
    /// plainly with NotSupportedException, which the dispatcher answers as an error.
    /// </summary>
    public partial class SILOrgEngine
    {
        public object InstChangeSettings(params object[] args) => throw new System.NotSupportedException("SILOrgEngine.InstChangeSettings is not built yet");
    }
}
