/*
 * Enumerations for the key management API: a local DayOfWeek numbered like System.DayOfWeek, which
 * takes precedence over the System one inside this namespace, plus key rotation response states
 * and rotation steps.
 */
using System;

namespace ValvoVex.DMZ.KeyManagementService.Api
{
    public enum DayOfWeek
    {
        Sunday = 0,
        Monday = 1,
        Tuesday = 2,
        Wednesday = 3,
        Thursday = 4,
        Friday = 5,
        Saturday = 6
    }

    public enum KeyRotationResponseState
    {
        None = 0,
        EstimateInProgress = 1,
        EstimateAvailable = 2,
        RotationInProgress = 3,
        RotationPaused = 4,
        RotationOffSchedule = 5,
        RotationComplete = 6
    }

    public enum RotationResponseStep
    {
        Files = 0,
        Fields = 1,
        FilesFollowUp = 2,
        FieldsFollowUp = 3
    }
}
