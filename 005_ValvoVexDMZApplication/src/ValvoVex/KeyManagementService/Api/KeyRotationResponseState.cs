/*
 * Lists key-rotation response states; None is the enum's default value.
 */
namespace ValvoVex.KeyManagementService.Api
{
    public enum KeyRotationResponseState
    {
        None,
        EstimateInProgress,
        EstimateAvailable,
        RotationInProgress,
        RotationComplete
    }
}
