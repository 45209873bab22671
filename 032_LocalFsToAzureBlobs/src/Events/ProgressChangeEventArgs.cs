/*
 * Carries one progress bar's state: Max is fixed, while the sender raises Progress in place.
 */
using System;

namespace LocalFsToAzureBlobs.Events
{
    internal class ProgressChangeEventArgs : EventArgs
    {
        public readonly int Max;
        public int Progress;

        public ProgressChangeEventArgs(int Max, int Progress)
        {
            this.Max = Max;
            this.Progress = Progress;
        }
    }
}
