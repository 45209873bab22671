namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    /// <summary>
    /// Stored numeric folder codes; root types equal the matching child type plus 100 for archives
    /// and webposts.
    /// </summary>
    public enum FolderTypeEnum
    {
        Virtual = 1,

        Normal = 4,

        Archive = 10,

        Webpost = 19,

        GlobalMessaging = 22,

        Mailbox = 25,

        Root = 99,

        RootArchives = 110,

        RootWebposts = 119,

        // Types of the newer folder model that 005's FolderAddHandler maps parent to child with.
        MyFolder = 41,

        MyFolderSubFolder = 42,

        MyFolderShared = 43,

        SharedFolder = 44,

        WorkSpace = 45
    }
}
