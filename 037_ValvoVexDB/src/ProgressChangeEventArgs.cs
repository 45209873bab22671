#region "Imports"
using System;
#endregion

namespace ValvoVex.DB
{
    /// <summary>
    /// Arguments for a change event for progress bars
    /// </summary>
    public class ProgressChangeEventArgs : EventArgs
    {
        /// <summary>
        /// The maximum value for progress changes
        /// </summary>
        public readonly int Max;

        /// <summary>
        /// Current progress value
        /// </summary>
        public int Progress { get; private set; }

        /// <summary>
        /// Constructor for ProgressChangeEventArgs
        /// </summary>
        /// <param name="Max">Maximum progress value</param>
        public ProgressChangeEventArgs(int Max)
        {
            // Progress starts at zero; Max is fixed once constructed.
            this.Max = Max;
            this.Progress = 0;
        }
        /// <summary>
        /// Will increment the progress value with an upper bounds check against the Max value
        /// </summary>
        public void IncrementProgress()
        {
            this.Progress++;
            // Progress is clamped at Max, so extra increments leave it at Max; a negative Max
            // gives Max right after the first increment.
            if (this.Progress > this.Max)
                this.Progress = this.Max;
        }
        /// <summary>
        /// The object override for the class
        /// </summary>
        /// <returns>A string representation of the object</returns>
        public override string ToString()
        {
            return String.Format("ProgressChangeEventArgs: Max={0}; Progress={1}", this.Max, this.Progress);
        }
    }
}
