/*
 * Animates a product's progress bar on a worker thread. It steps a ProductProgressTable from 1 to
 * 99 percent over about the given number of seconds. It stops early once another caller changes
 * the table's progress or moves it out of the installing state.
 */
using System;
using System.Threading;

namespace Priveren.InstallUI
{
    public class DlgDownloadAndInstallProgressThread
    {
        public struct ProgressData
        {
            public ProductProgressTable ProgressTable;
            public int nTimeSeconds;
        };

        /// <summary>
        /// Takes object so it can run as a ParameterizedThreadStart. Input other than ProgressData
        /// does nothing, and every exception is swallowed.
        /// </summary>
        public static void StartTimedProgress(object oInput)
        {
            try
            {
                if (oInput is ProgressData)
                {
                    ProgressData data = (ProgressData)oInput;

                    // Each of the 99 steps sleeps a hundredth of the total. For example,
                    // nTimeSeconds 30 gives 300 ms per step, which is about 29.7 s overall.
                    int nSleepTime = data.nTimeSeconds * 10;

                    for (int j = 1; j < 100; j++)
                    {
                        int nCurProgress = j;
                        data.ProgressTable.Progress = nCurProgress;
                        data.ProgressTable.Refresh();
                        Thread.Sleep(nSleepTime);
                        // Progress differs from nCurProgress only if another caller wrote a new
                        // value during the sleep, so the loop yields to real progress or a state
                        // change.
                        if (data.ProgressTable.Progress != nCurProgress
                            || data.ProgressTable.ProductState != ProductProgressTable.ProductStates.STATE_INSTALLING)
                        {
                            break;
                        }
                    }
                }
            }
            catch
            { }
        }
        public DlgDownloadAndInstallProgressThread() { }
    }
}
