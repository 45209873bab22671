/*
 * Pairs a file path with an optional timestamp and the FileTimestampType that tags it.
 */
using System;

namespace ValvoVex.DMZ.Application.Contracts.FileSystem
{
    public class FilePathWithTimeStamp
    {
        public FilePath Path { get; set; }

        public DateTimeOffset? Timestamp { get; set; }

        public FileTimestampType TimestampType { get; set; }
    }
}
