namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Members the machine interface (068 SILMachine) calls that are not built yet: each one fails
    /// plainly with NotSupportedException, which the dispatcher answers as an error.
    /// </summary>
    public partial class SILCurrentUser
    {

        public object FTPCertPlusPW(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.FTPCertPlusPW is not built yet");

        public object FTPCertRequired(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.FTPCertRequired is not built yet");

        public object IsAllowedFromInterface(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.IsAllowedFromInterface is not built yet");

        public object SSHCertPlusPW(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.SSHCertPlusPW is not built yet");

        public object SSHCertRequired(params object[] args) => throw new System.NotSupportedException("SILCurrentUser.SSHCertRequired is not built yet");

    }
}
