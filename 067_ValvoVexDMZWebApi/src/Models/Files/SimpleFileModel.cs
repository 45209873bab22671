/*
 * Adds a path, an upload timestamp and a new flag to the public file model.
 */
using System;

namespace ValvoVex.DMZ.WebApi.Models.Files
{
    public class SimpleFileModel : PublicFileModel
    {
        public string Path { get; set; }

        public DateTime UploadStamp { get; set; }

        public bool IsNew { get; set; }
    }
}
