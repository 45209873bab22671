/*
 * Path of an org's data folder. With a folder id, the parts are the org id and then the folder id,
 * each formatted with the invariant culture: orgId 7 and folderId 42 give ["7","42"].
 */
using System.Globalization;

namespace ValvoVex.DMZ.Application.Contracts.FileSystem
{
    public class DataFolderPath : OrgFolder
    {
        public DataFolderPath(int orgId, int folderId)
            : base(orgId, new[]
            {
                orgId.ToString(CultureInfo.InvariantCulture),
                folderId.ToString(CultureInfo.InvariantCulture)
            })
        {
            this.FolderId = folderId;
            this.IsFolderIdRecovered = true;
        }

        /// <summary>
        /// Org-only form: the parts are just the org id, FolderId stays 0 and IsFolderIdRecovered
        /// is false.
        /// </summary>
        public DataFolderPath(int orgId)
            : base(orgId)
        {
            this.IsFolderIdRecovered = false;
        }

        public int FolderId { get; }

        public bool IsFolderIdRecovered { get; }
    }
}
