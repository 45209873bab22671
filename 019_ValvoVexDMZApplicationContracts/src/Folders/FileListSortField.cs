/*
 * Sort columns with fixed numbers: None is -1, Name 0 and DateTime 1, while 2 and 4 are
 * unassigned.
 */
using System;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public enum FileListSortField
    {
        None = -1,
        Name,
        DateTime,
        FileSize = 3,
        UploadUsername = 5,
        DownloadCount = 6
    }
}
