/*
 * Creates a per-organization rotation scheduler, handing it that org's pause and resume actions
 * together with the date, timer and logging providers this factory holds.
 */
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Crosscutting.Contracts;

namespace ValvoVex.DMZ.KeyManagementService.Scheduler
{
    public class RotationSchedulerFactory : IRotationSchedulerFactory
    {
        private readonly IDateTimeProvider _dateTimeProvider;
        private readonly ITimerProvider _timerProvider;
        private readonly ILogger _logger;

        public RotationSchedulerFactory(
            IDateTimeProvider dateTimeProvider,
            ITimerProvider timerProvider,
            ILogger logger)
        {
            _dateTimeProvider = dateTimeProvider;
            _timerProvider = timerProvider;
            _logger = logger;
        }

        /// <summary>
        /// Each call builds a new scheduler and nothing is cached, so two calls for the same org
        /// give two independent instances.
        /// </summary>
        public IRotationSchedulerService CreateScheduler(int orgId, ScheduledRotationAction pauseAction, ScheduledRotationAction resumeAction)
        {
            return new RotationSchedulerService(
                orgId,
                pauseAction,
                resumeAction,
                _dateTimeProvider,
                _timerProvider,
                _logger
                );
        }
    }
}
