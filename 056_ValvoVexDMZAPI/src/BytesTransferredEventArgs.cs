using System;

namespace ValvoVex.DMZ.API
{
    /// <summary>
    /// Provides statistics for bytes transferred notifications.
    /// </summary>
    public class BytesTransferredEventArgs : EventArgs
    {
        /// <summary>
        /// Indicates whether to cancel the data transfer.  <p></p>The default is false.
        /// </summary>
        public bool Cancel;

        /// <summary>
        /// The number of bytes transferred so far.
        /// </summary>
        public long BytesTransferred = -1;

        /// <summary>
        /// The total number of bytes in the data transfer.  Set to -1 if not known.
        /// </summary>
        public long BytesTotal = -1;

        /// <summary>
        /// Chains with -1, so a transfer of unknown size reports BytesTotal as -1.
        /// </summary>
        internal BytesTransferredEventArgs() : this(-1)
        {
        }

        internal BytesTransferredEventArgs(long BytesTotal)
        {
            // Overrides the -1 field initializer, so every constructed instance starts its count
            // at zero, never -1.
            this.BytesTransferred = 0;
            this.BytesTotal = BytesTotal;
        }
    }
}
