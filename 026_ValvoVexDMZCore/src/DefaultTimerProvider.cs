using System;
using System.Diagnostics;
using System.Threading;
using ValvoVex.DMZ.Crosscutting.Contracts;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Timers, stopwatches and sleepers over the framework's own.
    /// </summary>
    public class DefaultTimerProvider : ITimerProvider
    {
        public ITimer CreateTimer(Action action, TimeSpan dueTime)
        {
            return new ThreadingTimer(action, dueTime, Timeout.InfiniteTimeSpan);
        }

        public ITimer CreateTimer(Action action, TimeSpan dueTime, TimeSpan period)
        {
            return new ThreadingTimer(action, dueTime, period);
        }

        public IStopwatch CreateStopwatch()
        {
            return new StopwatchAdapter();
        }

        public ISleeper CreateSleeper()
        {
            return new ThreadSleeper();
        }

        /// <summary>
        /// Runs the action once after the due time, then every period (unless the period is
        /// infinite), from Start until Stop.
        /// </summary>
        private sealed class ThreadingTimer : ITimer
        {
            private readonly object _lock = new object();
            private readonly Action _action;
            private readonly TimeSpan _dueTime;
            private readonly TimeSpan _period;
            private Timer _timer;

            public ThreadingTimer(Action action, TimeSpan dueTime, TimeSpan period)
            {
                _action = action;
                _dueTime = dueTime;
                _period = period;
            }

            public void Start()
            {
                lock (_lock)
                {
                    if (_timer == null)
                        _timer = new Timer(_ => _action(), null, _dueTime, _period);
                }
            }

            public bool IsRunning()
            {
                lock (_lock)
                    return _timer != null;
            }

            public void Stop()
            {
                lock (_lock)
                {
                    _timer?.Dispose();
                    _timer = null;
                }
            }
        }

        private sealed class StopwatchAdapter : IStopwatch
        {
            private readonly Stopwatch _stopwatch = new Stopwatch();

            public void Start() => _stopwatch.Start();

            public void Stop() => _stopwatch.Stop();

            public TimeSpan GetElapsed() => _stopwatch.Elapsed;
        }

        private sealed class ThreadSleeper : ISleeper
        {
            public void Sleep(int milliseconds) => Thread.Sleep(milliseconds);
        }
    }
}
