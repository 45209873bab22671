using System;

namespace ValvoVex.DMZ.Crosscutting.Contracts
{
  /// <summary>
  /// Provides ITimer and IStopwatch instances to other components.
  /// </summary>
  public interface ITimerProvider
  {
    /// <summary>
    /// Creates <see cref="ITimer"/>,  that will execute 'action', after 'dueTime' and will NOT repeat it.
    /// </summary>
    /// <param name="action">The code for the <see cref="ITimer"/> to execute.</param>
    /// <param name="dueTime">The delay after which to execute the 'action'</param>
    /// <returns>The new <see cref="ITimer"/></returns>
    ITimer CreateTimer(Action action, TimeSpan dueTime);

    /// <summary>
    /// Creates <see cref="ITimer"/> that will repeat the execution of 'action' every 'period', after 'dueTime'.
    /// </summary>
    /// <param name="action">The code for the <see cref="ITimer"/> to execute.</param>
    /// <param name="dueTime">The delay after which to execute the 'action'</param>
    /// <param name="period">The time between subsequent executions of 'action'.</param>
    /// <returns>The new <see cref="ITimer"/></returns>
    ITimer CreateTimer(Action action, TimeSpan dueTime, TimeSpan period);

    /// <summary>
    /// Creates an IStopwatch instance.
    /// </summary>
    /// <returns>The new <see cref="IStopwatch"/></returns>
    IStopwatch CreateStopwatch();

    /// <summary>
    /// Creates an ISleeper instance
    /// </summary>
    /// <returns>The new <see cref="ISleeper"/></returns>
    ISleeper CreateSleeper();
  }
}
