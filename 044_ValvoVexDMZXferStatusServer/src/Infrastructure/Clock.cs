/*
 * Real IClock: reads local DateTime.Now and hands out timers that fire the given action every
 * interval milliseconds until disposed.
 */
using System;
using System.Timers;

namespace ValvoVex.DMZ.XferStatusServer.Infrastructure
{
    public class DefaultClock : IClock
    {
        public long Ticks => DateTime.Now.Ticks;
        public DateTime Now => DateTime.Now;

        public ITimer StartTimer(Action action, int interval)
        {
            return new DefaultTimer(action, interval);
        }
    }

    public class DefaultTimer : ITimer
    {
        private readonly Timer _timer;

        public DefaultTimer(Action action, int interval)
        {
            _timer = new Timer(interval);
            // Elapsed is raised on thread-pool threads, so a slow action may overlap its next
            // call.
            _timer.Elapsed += (sender, args) => { action(); };
            _timer.AutoReset = true;
            _timer.Enabled = true;
        }

        public void Dispose()
        {
            _timer.Dispose();
        }
    }
}
