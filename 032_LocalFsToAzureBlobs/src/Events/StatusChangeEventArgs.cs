/*
 * Carries the new status text; the constructor's argument always overwrites the empty default.
 */
using System;

namespace LocalFsToAzureBlobs.Events
{
    internal class StatusChangeEventArgs : EventArgs
    {
        public readonly string Status = string.Empty;

        public StatusChangeEventArgs(string Status)
        {
            this.Status = Status;
        }
    }
}
