using System;
using System.Threading.Tasks;

namespace ValvoVex.DMZ.XferStatusServer
{
    public static class XferStatusServerExtensions
    {
        /// <summary>
        /// Ensures that any exception raised by the task will crash the current process
        /// </summary>
        /// <param name="task">The task to watch for process-failing exceptions</param>
        public static Task FailFastOnException(this Task task, string message)
        {
            task.ContinueWith(
                antecedent => Environment.FailFast(message, antecedent.Exception),
                TaskContinuationOptions.OnlyOnFaulted | TaskContinuationOptions.ExecuteSynchronously);
            return task;
        }
    }
}
