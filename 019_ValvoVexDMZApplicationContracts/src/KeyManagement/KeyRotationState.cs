namespace ValvoVex.DMZ.Application.Contracts.KeyManagement
{
    /// <summary>
    /// Stored as int; keep the numbers when adding states.
    /// </summary>
    [Newtonsoft.Json.JsonConverter(typeof(Common.JoinedNamesEnumConverter))]
    public enum KeyRotationState : int
    {
        None = 0,
        EstimateInProgress = 1,
        EstimateAvailable = 2,
        RotationInProgress = 3,
        RotationPaused = 4,
        RotationOffSchedule = 5,
        RotationComplete = 6,

        // Names the key management service uses for the same states.
        Undefined = None,
        NotRotating = None,
        EstimatingEncryption = EstimateInProgress,
        EstimatedEncryption = EstimateAvailable,
        EncryptingOnSchedule = RotationInProgress,
        // The schedule's state inside its window (or with no schedule): the rotation runs.
        Paused = RotationInProgress,
        PausedOffSchedule = RotationPaused,
        OffHours = RotationOffSchedule,
        PausedOnSchedule = RotationOffSchedule,
        RotationScheduledPaused = RotationOffSchedule,
        FinishingEncryption = RotationComplete,
    }
}
