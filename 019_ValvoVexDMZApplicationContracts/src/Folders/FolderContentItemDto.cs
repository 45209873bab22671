/*
 * One item in a folder listing, with Type telling which kind of item it is. Size, FolderType and
 * IsShared are nullable, so each can be left unset.
 */
using System;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class FolderContentItemDto
    {
        public string Id { get; set; }
        public string ParentId { get; set; }
        public ContentItemTypeEnum Type { get; set; }
        public string Name { get; set; }
        public string Path { get; set; }
        public DateTime LastUpdateTime { get; set; }
        public long? Size { get; set; }
        public FolderTypeEnum? FolderType { get; set; }
        public bool? IsShared { get; set; }
    }
}
