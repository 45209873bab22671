/*
 * Declares the per-organization control surface for key rotation. Callers initialize and shut down
 * the service, then start or cancel estimates. They begin a rotation with a passphrase and
 * schedule, pause or resume it, change its schedule, and clear its status. Most calls return a
 * KeyRotationStateContainer.
 */
using System;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.KeyManagementService.State;

namespace ValvoVex.DMZ.KeyManagementService
{
    public interface IKeyRotationService
    {
        void Initialize();
        void Shutdown();

        KeyRotationStateContainer GetStatus(int orgId);
        KeyRotationStateContainer BeginKeyRotationEstimate(int orgId);
        void CancelEstimate(int orgId);
        KeyRotationStateContainer BeginKeyRotation(int orgId, string passphrase, KeyRotationSchedule schedule);
        /// <summary>
        /// PauseRotation and ResumeRotation share the ScheduledRotationAction delegate's shape
        /// (int, bool, DateTime returning a container), so either can be handed to the scheduler
        /// factory as a callback.
        /// </summary>
        KeyRotationStateContainer PauseRotation(int orgId, bool isScheduled, DateTime scheduledResumeTime = new DateTime());
        KeyRotationStateContainer ResumeRotation(int orgId, bool isScheduled, DateTime scheduledPauseTime = new DateTime());
        KeyRotationStateContainer SetRotationSchedule(int orgId, KeyRotationSchedule schedule);

        void ClearRotationStatus(int orgId);
    }
}
