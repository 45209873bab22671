/*
 * Rotation progress for one organisation. It extends the rotation DTO with resume markers and
 * follow-up tracking, and it provides a copy whose failure lists can be changed without changing
 * the original's.
 */
using System;
using System.Collections.Generic;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;

namespace ValvoVex.DMZ.KeyManagementService.State
{
    [Serializable]
    public class KeyRotationRotationState : KeyRotationDetailsDto
    {
        /// <summary>
        /// Id of the last converted file; StateManager clears it when it sets a follow-up pass.
        /// </summary>
        public string LastConvertedFileId { get; set; }
        /// <summary>
        /// Set by StateManager.SetRotationFollowUp, which defaults it to 1.
        /// </summary>
        public int FollowUpCount { get; set; }
        public bool IsFollowUp { get; set; }
        /// <summary>
        /// Last converted database value, given as table, row key and column; it is cleared
        /// together with LastConvertedFileId for a follow-up pass.
        /// </summary>
        public EncryptedDatabaseFieldTableRow LastConvertedEncryptedDatabaseField { get; set; }

        /// <summary>
        /// The two failure lists are rebuilt as new lists holding the same items, so adding or
        /// removing items on the copy leaves this instance's lists unchanged. The list items and
        /// LastConvertedEncryptedDatabaseField remain shared references, and a null list stays
        /// null.
        /// </summary>
        public KeyRotationRotationState Copy()
        {
            return new KeyRotationRotationState {
                TimeStarted = TimeStarted,
                CompletedEncryptedFiles = CompletedEncryptedFiles,
                TotalEncryptedFiles = TotalEncryptedFiles,
                CompletedEncryptedFileBytes = CompletedEncryptedFileBytes,
                TotalEncryptedFileBytes = TotalEncryptedFileBytes,
                CompletedEncryptedDatabaseFields = CompletedEncryptedDatabaseFields,
                TotalEncryptedDatabaseFields = TotalEncryptedDatabaseFields,
                RuntimeSeconds = RuntimeSeconds,
                EstimatedSecondsRemaining = EstimatedSecondsRemaining,
                LastConvertedFileId = LastConvertedFileId,
                CurrentStep = CurrentStep,
                Schedule = Schedule,
                IsFollowUp = IsFollowUp,
                FollowUpCount = FollowUpCount,
                LastConvertedEncryptedDatabaseField = LastConvertedEncryptedDatabaseField,
                FailedEncryptedFiles = (
                    FailedEncryptedFiles == null
                    ? null
                    : new List<FailedEncryptedFile>(FailedEncryptedFiles)
                ),
                FailedEncryptedFields = (
                    FailedEncryptedFields == null
                    ? null
                    : new List<FailedEncryptedField>(FailedEncryptedFields)
                ),
                NextScheduledEvent = NextScheduledEvent
            };
        }

        public override string ToString()
        {
            return $"{nameof(KeyRotationRotationState)}: TimeStarted={TimeStarted}; RuntimeSeconds={RuntimeSeconds}";
        }
    }
}
