/*
 * Records a file that failed, by file and folder ids, file name and folder path, all as strings.
 */
using System;

namespace ValvoVex.DMZ.Application.Contracts.KeyManagement
{
    public class FailedEncryptedFile : FailedEncryptedData
    {
        public String FileId { get; set; }
        public String FolderId { get; set; }
        public String FileName { get; set; }
        public String FolderPath { get; set; }
    }
}
