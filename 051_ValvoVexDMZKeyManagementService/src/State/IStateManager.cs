/*
 * Declares the store of per-organization rotation state. It covers service initialization and
 * shutdown, lookup of one state or all states, and estimate start and completion. It also covers
 * rotation start with its initial state, schedule and next event, along with progress, schedule
 * changes, pauses and resumes. Rotation errors can be recorded and later resolved, follow-ups
 * counted, and the rotation completed or its state reset. Most calls return a
 * KeyRotationStateContainer.
 */
using System;
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.KeyManagementService.Estimation;
using ValvoVex.DMZ.KeyManagementService.Rotation;

namespace ValvoVex.DMZ.KeyManagementService.State
{
    public interface IStateManager
    {
        void Initialize();
        void Shutdown();

        IEnumerable<KeyRotationStateContainer> GetAllStates();
        KeyRotationStateContainer GetState(int orgId);
        KeyRotationStateContainer BeginEstimate(int orgId);
        KeyRotationStateContainer CompleteEstimate(int orgId, EstimateInfo estimateInfo);
        KeyRotationStateContainer BeginRotation(int orgId, KeyRotationState startingState, KeyRotationSchedule schedule, DateTime nextScheduledEvent);
        KeyRotationStateContainer SetRotationProgress(int orgId, RotationProgressInfo progressInfo, int runtimeSeconds, int estimatedSecondsRemaining);
        KeyRotationStateContainer SetRotationSchedule(int orgId, KeyRotationSchedule newSchedule, DateTime nextScheduledEvent);
        KeyRotationStateContainer PauseRotation(int orgId, bool isSchedule, DateTime nextScheduledEvent = new DateTime());
        KeyRotationStateContainer ResumeRotation(int orgId, bool isSchedule, bool isOffSchedule, DateTime nextScheduledEvent = new DateTime());
        KeyRotationStateContainer RecordRotationError(int orgId, FailedEncryptedData rotationError);
        KeyRotationStateContainer ResolveRotationError(int orgId, FailedEncryptedData rotationError);
        KeyRotationStateContainer SetRotationFollowUp(int orgId, int followUpCount = 1);
        KeyRotationStateContainer CompleteRotation(int orgId);

        void ResetState(int orgId);
    }
}
