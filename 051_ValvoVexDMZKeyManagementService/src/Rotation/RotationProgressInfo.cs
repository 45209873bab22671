/*
 * Carries one progress report from a rotation action to its caller; nullable members let a report
 * fill only what it knows, such as the opening report that sets just CurrentStep.
 */
namespace ValvoVex.DMZ.KeyManagementService.Rotation
{
    using System.Collections.Generic;
    using Application.Contracts.KeyManagement;
    using State;

    public class RotationProgressInfo
    {
        public int? CompletedEncryptedFiles { get; set; }
        public int? TotalEncryptedFiles { get; set; }
        public long? CompletedEncryptedFileBytes { get; set; }
        public long? TotalEncryptedFileBytes { get; set; }

        public int? CompletedEncryptedDatabaseFields { get; set; }
        public List<FailedEncryptedFile> FailedEncryptedFiles { get; set; }
        public List<FailedEncryptedField> FailedEncryptedFields { get; set; }
        public int? TotalEncryptedDatabaseFields { get; set; }

        /// <summary>
        /// Null when no resume point applies, as in the follow-up file pass.
        /// </summary>
        public string LastConvertedFileId { get; set; }
        public EncryptedDatabaseFieldTableRow LastConvertedEncryptedDatabaseField { get; set; }
        public RotationStep CurrentStep { get; set; }

        /// <summary>
        /// Unset counters print as empty, so a step-only report prints "Files /; Fields /".
        /// </summary>
        public override string ToString()
        {
            return
                $"{nameof(RotationProgressInfo)}: Files {CompletedEncryptedFiles}/{TotalEncryptedFiles}; Fields {CompletedEncryptedDatabaseFields}/{TotalEncryptedDatabaseFields}";
        }
    }
}
