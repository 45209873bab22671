/*
 * Event argument types for reporting import progress: a stage change with its action count,
 * current action and status text, a change of the current action alone, and a change of status
 * text alone.
 */
using System;

namespace Priveren.DMZ.Import
{
    public class StageChangeEventArgs : EventArgs
    {
        /// <summary>
        /// Paired with Actions and Action, which give the total and current actions within this
        /// stage.
        /// </summary>
        public readonly ImportStage Stage;
        public readonly long Actions;
        public readonly long Action;
        public readonly string Status;

        public StageChangeEventArgs(ImportStage stage, long actions, long action, string status)
        {
            this.Stage = stage;
            this.Actions = actions;
            this.Action = action;
            this.Status = status;
        }
    }

    public class ActionChangeEventArgs : EventArgs
    {
        /// <summary>
        /// Unlike the other argument fields, this one is writable after construction.
        /// </summary>
        public long Action;

        public ActionChangeEventArgs(long action)
        {
            this.Action = action;
        }
    }

    public class StatusChangeEventArgs : EventArgs
    {
        public readonly string Status = string.Empty;

        public StatusChangeEventArgs(string Status)
        {
            this.Status = Status;
        }
    }
}
