/*
 * Passes the stage the conversion has just entered to StageChangeEvent subscribers.
 */
using System;
using LocalFsToAzureBlobs.Conversion;

namespace LocalFsToAzureBlobs.Events
{
    internal class StageChangeEventArgs: EventArgs
    {
        public readonly ConversionStage Stage;

        public StageChangeEventArgs(ConversionStage Stage)
        {
            this.Stage = Stage;
        }
    }
}
