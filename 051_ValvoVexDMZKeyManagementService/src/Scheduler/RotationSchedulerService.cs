/*
 * Drives a per-organisation timer that alternates between two callbacks at the boundaries of a
 * weekly key-rotation window keyed by DayOfWeek. ResetTimer stops any running timer, checks
 * whether the current time falls inside today's window, and arms one timer for the next boundary.
 * Each timer callback arms the opposite timer before invoking its callback, so the two keep
 * chaining. Boundaries come from the static helpers, which compare hours and minutes only, treat a
 * window's end minute as exclusive, and merge windows that run across midnight into one.
 */
using System;
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.KeyManagementService.Scheduler
{
    public class RotationSchedulerService : IRotationSchedulerService
    {
        readonly int _orgId;
        readonly ScheduledRotationAction _pauseAction;
        readonly ScheduledRotationAction _resumeAction;

        readonly IDateTimeProvider _dateTimeProvider;
        readonly ITimerProvider _timerProvider;
        /// <summary>
        /// Holds only the most recently armed timer; ScheduleAction replaces it on each call, and
        /// CancelTimer stops whatever it currently refers to.
        /// </summary>
        ITimer _scheduleTimer;

        readonly ILogger _logger;

        public RotationSchedulerService(int orgId, ScheduledRotationAction pauseAction, ScheduledRotationAction resumeAction, IDateTimeProvider dateTimeProvider, ITimerProvider timerProvider, ILogger logger)
        {
            _orgId = orgId;
            _pauseAction = pauseAction;
            _resumeAction = resumeAction;

            _dateTimeProvider = dateTimeProvider;
            _timerProvider = timerProvider;
            _logger = logger;
        }

        #region IRotationSchedulerService

        /// <summary>
        /// Returns the moment the newly armed timer will fire, or default(DateTime) when the
        /// schedule is disabled and nothing is armed.
        /// </summary>
        public DateTime ResetTimer(KeyRotationSchedule schedule)
        {
            // Stops the previous timer before a new one replaces it in _scheduleTimer.
            CancelTimer();

            if (schedule.Enabled == false)
            {
                return new DateTime();
            }

            switch (GetStateFromSchedule(schedule, _dateTimeProvider.GetNow()))
            {
                // Inside today's window, the next breakpoint is the window's end, so the pause
                // callback is armed for that moment.
                case KeyRotationState.Paused:
                    return SchedulePauseAction(schedule);
                // Outside any window, the next breakpoint is a window's start, so the resume
                // callback is armed for it.
                case KeyRotationState.OffHours:
                    return ScheduleResumeAction(schedule);
            }

            return new DateTime();
        }

        public void CancelTimer()
        {
            _logger.Debug($"{nameof(RotationSchedulerService)}.{nameof(CancelTimer)}: Canceling scheduled timer (if set) for org {_orgId}");
            _scheduleTimer?.Stop();
        }

        public DateTime SchedulePauseAction(KeyRotationSchedule schedule)
        {
            _logger.Debug($"{nameof(RotationSchedulerService)}.{nameof(SchedulePauseAction)}: Scheduling Rotation Pause for org {_orgId}");
            // The callback arms the resume timer first, so that timer's fire time can be passed to
            // the pause callback as the next event.
            return ScheduleAction(schedule, () =>
            {
                DateTime nextEvent = ScheduleResumeAction(schedule);
                _pauseAction.Invoke(_orgId, true, nextEvent);
            });
        }

        public DateTime ScheduleResumeAction(KeyRotationSchedule schedule)
        {
            _logger.Debug($"{nameof(RotationSchedulerService)}.{nameof(ScheduleResumeAction)}: Scheduling Rotation Resume for org {_orgId}");
            // Mirrors SchedulePauseAction: arming the pause timer first gives the resume callback
            // its next event time.
            return ScheduleAction(schedule, () =>
            {
                DateTime nextEvent = SchedulePauseAction(schedule);
                _resumeAction.Invoke(_orgId, true, nextEvent);
            });
        }

        #endregion

        #region Supporting Schedule and Timer methods

        /// <summary>
        /// The delay is the gap to the next breakpoint. For example, at 08:30 with a window
        /// starting at 09:00, the timer is armed for 30 minutes.
        /// </summary>
        private DateTime ScheduleAction(KeyRotationSchedule schedule, Action action)
        {
            var now = _dateTimeProvider.GetNow();
            var next = GetNextScheduledBreakpoint(schedule, now);
            var diff = next - now;
            _logger.Debug($"{nameof(RotationSchedulerService)}.{nameof(ScheduleAction)}: Timer scheduled for {next.ToShortTimeString()}, {next.ToShortDateString()} for org {_orgId}");
            _scheduleTimer = _timerProvider.CreateTimer(action, diff);
            _scheduleTimer.Start();
            return next;
        }

        public static KeyRotationState GetStateFromSchedule(KeyRotationSchedule schedule, DateTime now)
        {
            // A disabled schedule always reports Paused; an enabled one is Paused only while the
            // time is inside its day's window.
            KeyRotationState state = KeyRotationState.Paused;

            if (schedule.Enabled && !IsTimeInsideDaySchedule(schedule.Days, now, out _))
            {
                state = KeyRotationState.OffHours;
            }

            return state;
        }

        /// <summary>
        /// Returns the end of the current window if inside one, otherwise today's start if it is
        /// still ahead, otherwise the start of the first scheduled day after today, wrapping round
        /// to today next week.
        /// </summary>
        public static DateTime GetNextScheduledBreakpoint(KeyRotationSchedule schedule, DateTime now)
        {
            DayOfWeek currentDay = now.DayOfWeek;
            if (IsTimeInsideDaySchedule(schedule.Days, now, out RotationScheduleDay daySchedule))
            {
                return CheckOvernightSchedule(schedule.Days, daySchedule, currentDay, now);
            }

            if (IsBeforeDaySchedule(daySchedule, now)) // There IS schedule today, but it's not started
            {
                return new DateTime(now.Year, now.Month, now.Day, daySchedule.StartHours, daySchedule.StartMinutes, 0);
            }

            // The loop visits tomorrow through today, seven days in all; if only today matches,
            // the offset is 7. For example, at Wednesday 18:00 with only Monday 09:00 scheduled,
            // the offset is 7 - 3 + 1 = 5, giving next Monday 09:00.
            currentDay = NextDay(currentDay);
            do
            {
                if (schedule.Days.TryGetValue(currentDay, out daySchedule))
                {
                    int offset = CalcDaysAway(now.DayOfWeek, currentDay);
                    return new DateTime(now.Year, now.Month, now.Day, daySchedule.StartHours, daySchedule.StartMinutes, 0).AddDays(offset);
                }

                currentDay = NextDay(currentDay);
            } while (currentDay != NextDay(now.DayOfWeek));

            // Reached only when the dictionary holds no days.
            throw new ApplicationException("Cannot have an Empty Schedule");
        }

        static bool IsBeforeDaySchedule(RotationScheduleDay daySchedule, DateTime now)
        {
            if (daySchedule == null)
            {
                return false;
            }
            // Compares hours, then minutes, ignoring seconds; a missing day is never before its
            // window.
            return (daySchedule.StartHours > now.Hour || 
                    (daySchedule.StartHours == now.Hour && daySchedule.StartMinutes > now.Minute));
        }

        /// <summary>
        /// A missing day counts as already over. The end minute is exclusive: with an end of 17:30,
        /// 17:29 is inside and 17:30 is after.
        /// </summary>
        static bool IsAfterDaySchedule(RotationScheduleDay daySchedule, DateTime now)
        {
            if (daySchedule == null)
            {
                return true;
            }

            return (daySchedule.EndHours < now.Hour ||
                    (daySchedule.EndHours == now.Hour && !(daySchedule.EndMinutes > now.Minute)));
        }

        /// <summary>
        /// Ends from 23:46 onward and starts before 00:15 count as touching midnight, so adjacent
        /// days chain in CheckOvernightSchedule.
        /// </summary>
        static bool IsEndOfDay(RotationScheduleDay daySchedule)
        {
            return daySchedule.EndHours == 23 && daySchedule.EndMinutes > 45;
        }

        static bool IsStartOfDay(RotationScheduleDay daySchedule)
        {
            return daySchedule.StartHours == 0 && daySchedule.StartMinutes < 15;
        }

        static bool IsTimeInsideDaySchedule(Dictionary<DayOfWeek, RotationScheduleDay> days, DateTime time, out RotationScheduleDay daySchedule)
        {
            return days.TryGetValue(time.DayOfWeek, out daySchedule) 
                && !IsBeforeDaySchedule(daySchedule, time) 
                && !IsAfterDaySchedule(daySchedule, time);
        }

        /// <summary>
        /// Follows a window past midnight while each day ends near 23:59 and the next starts near
        /// 00:00, then returns the end of the last linked day. For example, with Friday 20:00 to
        /// 23:59 and Saturday 00:00 to 06:00, at Friday 22:00 it returns Saturday 06:00 (offset 1).
        /// The daySchedule argument is replaced by the lookup for endDay, and the nextDay check
        /// stops recursion once a full week is chained.
        /// </summary>
        static DateTime CheckOvernightSchedule(Dictionary<DayOfWeek, RotationScheduleDay> days, RotationScheduleDay daySchedule, DayOfWeek endDay, DateTime now)
        {
            DayOfWeek nextDay = (DayOfWeek)(((int)endDay + 1) % 7);
            if (days.TryGetValue(endDay, out daySchedule)
                && IsEndOfDay(daySchedule)
                && days.TryGetValue(nextDay, out RotationScheduleDay nextDaySchedule) 
                && IsStartOfDay(nextDaySchedule)
                && nextDay != now.DayOfWeek) // Found overnight schedule
            {
                return CheckOvernightSchedule(days, nextDaySchedule, nextDay, now);
            }

            int offset = CalcDaysAway(now.DayOfWeek, endDay, true);
            return new DateTime(now.Year, now.Month, now.Day, daySchedule.EndHours, daySchedule.EndMinutes, 0).AddDays(offset);
        }

        /// <summary>
        /// Counts days forward from from to to; the same day gives 0 with allowSameDay and 7
        /// without it. For example, Friday (5) to Tuesday (2) gives 7 - 5 + 2 = 4.
        /// </summary>
        static int CalcDaysAway(DayOfWeek from, DayOfWeek to, bool allowSameDay = false)
        {
            if (from == to)
            {
                if (allowSameDay)
                {
                    return 0;
                }
                return 7;
            }

            if (from <= to)
            {
                return (int) to - (int) from;
            }

            return 7 - (int) from + (int) to;
        }

        /// <summary>
        /// Wraps Saturday (6) round to Sunday (0).
        /// </summary>
        static DayOfWeek NextDay(DayOfWeek day)
        {
            return (DayOfWeek) (((int) day + 1) % 7);
        }

        #endregion
    }
}
