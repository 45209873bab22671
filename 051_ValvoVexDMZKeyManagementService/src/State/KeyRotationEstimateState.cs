/*
 * Estimate results for one organisation's key rotation, which extend the estimate DTO with a copy
 * method and a short text form.
 */
using System;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;

namespace ValvoVex.DMZ.KeyManagementService.State
{
    [Serializable]
    public class KeyRotationEstimateState : KeyRotationEstimateDetailsDto
    {
        /// <summary>
        /// Copies the start time, estimated seconds, totals and both conversion rates field by
        /// field into a new object, so the caller can change the copy without touching this
        /// instance.
        /// </summary>
        public KeyRotationEstimateState Copy()
        {
            return new KeyRotationEstimateState {
                TimeStarted = TimeStarted,
                EstimatedSeconds = EstimatedSeconds,
                TotalEncryptedFiles = TotalEncryptedFiles,
                TotalEncryptedFileBytes = TotalEncryptedFileBytes,
                TotalEncryptedDatabaseFields = TotalEncryptedDatabaseFields,
                FieldsPerSecondConversionRate = FieldsPerSecondConversionRate,
                BytesPerSecondConversionRate = BytesPerSecondConversionRate
            };
        }

        public override string ToString()
        {
            return $"{nameof(KeyRotationEstimateState)}: TimeStarted={TimeStarted}; EstimatedSeconds={EstimatedSeconds}";
        }
    }
}
