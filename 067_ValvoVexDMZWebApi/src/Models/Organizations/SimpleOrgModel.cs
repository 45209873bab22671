namespace ValvoVex.DMZ.WebApi.Models.Organizations
{
    /// <summary>
    ///     Defines the <see cref="SimpleOrgModel" />
    /// </summary>
    public class SimpleOrgModel
    {
        /// <summary>
        ///     Gets or sets the Id
        /// </summary>
        public string Id { get; set; }

        /// <summary>
        ///     Gets or sets the Name
        /// </summary>
        public string Name { get; set; }
        
        /// <summary>
        ///     Gets or sets the UsersCount
        /// </summary>
        public int UsersCount { get; set; }
        
        /// <summary>
        ///     Gets or sets the FoldersCount
        /// </summary>
        public int FoldersCount { get; set; }
        
        /// <summary>
        ///     Gets or sets the FilesCount
        /// </summary>
        public int FilesCount { get; set; }
    }
}
