using System;

namespace ValvoVex.DMZ.XferStatusServer.Infrastructure
{
    /// <summary>
    /// A running periodic timer (IClock.StartTimer); disposing it stops it.
    /// </summary>
    public interface ITimer : IDisposable
    {
    }
}
