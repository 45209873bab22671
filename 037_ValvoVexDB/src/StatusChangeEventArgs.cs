#region "Imports"
using System;
#endregion

namespace ValvoVex.DB
{
    /// <summary>
    /// Arguments for an event when the engine's status is changed
    /// </summary>
    public class StatusChangeEventArgs : EventArgs
    {
        /// <summary>
        /// The status message
        /// </summary>
        public readonly string Status;

        /// <summary>
        /// Constructor for StatusChangeEventArgs
        /// </summary>
        /// <param name="Status">Status message</param>
        public StatusChangeEventArgs(string Status)
        {
            // The message is stored as given, including null.
            this.Status = Status;
        }
    }
}
