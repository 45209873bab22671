namespace ValvoVex.DMZ.Application.Contracts.KeyManagement
{
    /// <summary>
    /// Stored as int; keep the numbers when adding states.
    /// </summary>
    public enum KeyRotationState : int
    {
        None = 0,
        EstimateInProgress = 1,
        EstimateAvailable = 2,
        RotationInProgress = 3,
        RotationPaused = 4,
        RotationOffSchedule = 5,
        RotationComplete = 6,
    }
}
