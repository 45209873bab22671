/*
 * Per-organisation key rotation record: the overall state, plus optional estimate and rotation
 * details, tagged with the webfarm node that owns it.
 */
using System;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;

namespace ValvoVex.DMZ.KeyManagementService.State
{
    [Serializable]
    public class KeyRotationStateContainer
    {
        public int NodeId { get; set; }

        public int OrgId { get; set; }
        public KeyRotationState State { get; set; }

        public KeyRotationEstimateState EstimateState { get; set; }
        public KeyRotationRotationState RotationState { get; set; }

        /// <summary>
        /// The estimate and rotation parts are copied through their own Copy methods, and a null
        /// part stays null, so StateManager can edit the result freely.
        /// </summary>
        public KeyRotationStateContainer Copy()
        {
            return new KeyRotationStateContainer {
                NodeId = NodeId,
                OrgId = OrgId,
                State = State,
                EstimateState = EstimateState?.Copy(),
                RotationState = RotationState?.Copy()
            };
        }

        public override string ToString()
        {
            // NodeId appears in the text only when it is above zero.
            return $"{nameof(KeyRotationStateContainer)}: {(NodeId > 0 ? $"NodeId={NodeId}; " : string.Empty)}OrgId={OrgId}; State={State}";
        }
    }
}
