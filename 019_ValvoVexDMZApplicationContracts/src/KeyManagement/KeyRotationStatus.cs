/*
 * Describes where an organization's key rotation stands: a status object with the org, its state,
 * and two detail blocks, one for an estimate and one for a running rotation. All three types carry
 * the Serializable attribute, so serializers that check for it accept them.
 */
using System;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.KeyManagement
{
    [Serializable]
    public class KeyRotationStatusDto
    {
        public int OrgId { get; set; }
        public KeyRotationState State { get; set; }
        public KeyRotationEstimateDetailsDto EstimateDetails { get; set; }
        public KeyRotationDetailsDto RotationDetails { get; set; }

        public override string ToString()
        {
            // Shows only OrgId and State, where the enum prints its name, for example
            // "KeyRotationStatusDto: OrgID=7; State=" followed by that name. The detail blocks are
            // left out.
            return $"{nameof(KeyRotationStatusDto)}: OrgID={OrgId}; State={State}";
        }
    }

    [Serializable]
    public class KeyRotationEstimateDetailsDto
    {
        public DateTime TimeStarted { get; set; }
        /// <summary>
        /// Holds totals and measured rates. EstimatedSeconds is stored as a value and is not
        /// computed here from those totals and rates.
        /// </summary>
        public int EstimatedSeconds { get; set; }
        public int TotalEncryptedFiles { get; set; }
        public long TotalEncryptedFileBytes { get; set; }
        public int TotalEncryptedDatabaseFields { get; set; }
        public double FieldsPerSecondConversionRate { get; set; }
        public double BytesPerSecondConversionRate { get; set; }
    }

    [Serializable]
    public class KeyRotationDetailsDto
    {

        public DateTime TimeStarted { get; set; }

        /// <summary>
        /// Each Completed count pairs with a Total, so progress reads as, for example, 250 of 1000
        /// files, and callers compute any ratios.
        /// </summary>
        public int CompletedEncryptedFiles { get; set; }
        public int TotalEncryptedFiles { get; set; }

        public long CompletedEncryptedFileBytes { get; set; }
        public long TotalEncryptedFileBytes { get; set; }

        public int CompletedEncryptedDatabaseFields { get; set; }
        public int TotalEncryptedDatabaseFields { get; set; }

        public int RuntimeSeconds { get; set; }
        public int EstimatedSecondsRemaining { get; set; }

        public RotationStep CurrentStep { get; set; }

        public List<FailedEncryptedFile> FailedEncryptedFiles { get; set; }
        public List<FailedEncryptedField> FailedEncryptedFields { get; set; }

        public KeyRotationSchedule Schedule { get; set; }
        public DateTime? NextScheduledEvent { get; set; }
    }
}
