/*
 * Abstraction over current time, ticks and repeating timer creation.
 */
using System;

namespace ValvoVex.DMZ.XferStatusServer.Infrastructure
{
    public interface IClock
    {
        long Ticks { get; }
        DateTime Now { get; }

        ITimer StartTimer(Action action, int interval);
    }
}
