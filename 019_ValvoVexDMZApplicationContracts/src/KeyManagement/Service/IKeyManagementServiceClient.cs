/*
 * Client for a key rotation service in which each operation sends its own typed request. Six of
 * the eight operations return a KeyRotationStatusResult describing the current state. Clearing an
 * estimate or clearing the rotation status returns only a HasErrorResult. The operations cover
 * estimating, starting, pausing, resuming and scheduling a rotation.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.KeyManagement.Service
{
    public interface IKeyManagementServiceClient
    {
        KeyRotationStatusResult GetStatus(GetKeyRotationStatusRequest request);

        KeyRotationStatusResult BeginEstimate(BeginKeyRotationEstimateRequest request);

        HasErrorResult ClearEstimate(RemoveKeyRotationEstimateRequest request);

        KeyRotationStatusResult BeginRotation(BeginKeyRotationRequest request);

        KeyRotationStatusResult PauseRotation(PauseKeyRotationRequest request);

        KeyRotationStatusResult ResumeRotation(ResumeKeyRotationRequest request);

        KeyRotationStatusResult SetRotationSchedule(SetRotationScheduleRequest request);

        HasErrorResult ClearRotationStatus(RemoveKeyRotationStatusRequest request);
    }
}
