/*
 * Declares a per-organization scheduler built from pause and resume callbacks. It arms timers at
 * schedule breakpoints and returns the time each timer targets.
 */
using System;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.KeyManagementService.State;

namespace ValvoVex.DMZ.KeyManagementService.Scheduler
{
    /// <summary>
    /// RotationSchedulerService invokes these callbacks with isScheduledAction set to true and
    /// scheduledTime set to the breakpoint of the timer it armed just before.
    /// </summary>
    public delegate KeyRotationStateContainer ScheduledRotationAction(int orgId, bool isScheduledAction, DateTime scheduledTime);

    public interface IRotationSchedulerFactory
    {
        IRotationSchedulerService CreateScheduler(int orgId, ScheduledRotationAction pauseAction, ScheduledRotationAction resumeAction);
    }

    public interface IRotationSchedulerService
    {
        DateTime ResetTimer(KeyRotationSchedule schedule);
        void CancelTimer();
        DateTime SchedulePauseAction(KeyRotationSchedule schedule);
        DateTime ScheduleResumeAction(KeyRotationSchedule schedule);
    }
}
