/*
 * Carries the same state and detail blocks as KeyRotationStatusDto, plus a NodeId, beside the base
 * error state.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.KeyManagement
{
    public class KeyRotationStatusResult : HasErrorResult
    {
        public int NodeId { get; set; }
        public int OrgId { get; set; }
        public KeyRotationState State { get; set; }
        public KeyRotationEstimateDetailsDto EstimateDetails { get; set; }
        public KeyRotationDetailsDto RotationDetails { get; set; }
    }
}
