using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    public partial class SILFolderEngine
    {
        /// <summary>
        /// The folders the current user may upload to (ID, Name, FolderPath), sorted by the given
        /// column, for the site's upload wizard (ajax wizardmetadata).
        /// </summary>
        public List<SILDictionary<string, string>> FolderListUploadAllowedQuick(string sortBy, string nameMask, string pathMask, string orgId)
        {
            var info = new OutCollectionInfo();
            IEnumerable<SILFolder> folders = FolderListSummary(ref info, 1, 100000, sortBy, true, orgId, nameMask, pathMask, null, false, false);
            if (folders == null)
                return null;
            var list = new List<SILDictionary<string, string>>();
            foreach (SILFolder f in folders)
            {
                SILFolder folder = f;
                if (!User.MayXF(ref folder, "upload"))
                    continue;
                list.Add(new SILDictionary<string, string>(string.Empty)
                {
                    ["ID"] = f.ID.ToString(CultureInfo.InvariantCulture),
                    ["Name"] = f.Name,
                    ["FolderPath"] = f.FolderPath,
                });
            }
            return list;
        }
    }
}
