/*
 * Folder path tied to an org id; the public constructor uses that id, in invariant text, as the
 * only part.
 */
using System.Collections.Generic;
using System.Globalization;

namespace ValvoVex.DMZ.Application.Contracts.FileSystem
{
    public class OrgFolder : FolderPath
    {
        public OrgFolder(int orgId)
            : this(orgId, new[] { orgId.ToString(CultureInfo.InvariantCulture) })
        {
        }

        /// <summary>
        /// Lets subclasses such as DataFolderPath supply longer part lists while still recording
        /// OrgId.
        /// </summary>
        protected OrgFolder(int orgId, IReadOnlyCollection<string> parts)
            : base(parts)
        {
            this.OrgId = orgId;
        }

        public int OrgId { get; }
    }
}
