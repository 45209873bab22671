namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Members the machine interface (068 SILMachine) calls that are not built yet: each one fails
    /// plainly with NotSupportedException, which the dispatcher answers as an error.
    /// </summary>
    public partial class SILFolderEngine
    {
        public object FolderFindFilesInWildcardPath(params object[] args) => throw new System.NotSupportedException("SILFolderEngine.FolderFindFilesInWildcardPath is not built yet");

        public object FolderRelativePathToID(params object[] args) => throw new System.NotSupportedException("SILFolderEngine.FolderRelativePathToID is not built yet");

    }
}
