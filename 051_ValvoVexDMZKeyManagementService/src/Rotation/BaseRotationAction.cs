using System;
using System.Threading;
using System.Threading.Tasks;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.KeyManagementService.State;

namespace ValvoVex.DMZ.KeyManagementService.Rotation
{
    /// <summary>
    /// Common logic for all types of key rotation work that may be performed by the Key Management Service
    /// </summary>
    public abstract class BaseRotationAction : IRotationAction
    {
        protected readonly int OrgId;
        protected readonly ILogger Logger;

        protected BaseRotationAction(int orgId, ILogger logger)
        {
            OrgId = orgId;
            Logger = logger;
        }

        /// <summary>
        /// Perform a background rotation task.  Progress is reported
        /// through ProgressEvent, ErrorEvent and ErrorResolvedEvent.
        /// </summary>
        /// <param name="startingRotationState">The state of the current rotation.  See KeyRotationState for details.</param>
        /// <param name="cancelToken">A cancellation token triggered when the KMS service is shutting down.</param>
        /// <returns>A background Task for checking asynchronous completion status</returns>
        public Task Rotate(KeyRotationRotationState startingRotationState, CancellationToken cancelToken)
        {
            // Task.Run receives the token too, so a token already cancelled before the task starts
            // means the body never runs and the returned Task ends as cancelled rather than
            // faulted.
            return Task.Run(() => RotationTask(startingRotationState, cancelToken), cancelToken);
        }

        /// <summary>
        /// Empty by default so that derived actions without resources need no override. Derived
        /// actions that own a connection or other disposable state release it here.
        /// </summary>
        public virtual void Dispose()
        {
        }

        /// <summary>
        /// Returns true when there are still records that have failed to rotate and need to be retried
        /// when running a follow-up rotation period.
        /// </summary>
        /// <param name="currentRotationState">The current state of the rotation</param>
        /// <returns>True when there are still records to retry</returns>
        public abstract bool HasMoreWork(KeyRotationRotationState currentRotationState);

        /// <summary>
        /// Performs the actual key rotation.  May find the following properties in startingRotationState useful:
        /// TotalEncryptedDatabaseFields
        /// RegistryCompleteDate
        /// FailedEncryptedFields
        /// LastConvertedEncryptedDatabaseField
        /// PreviousPublicKeyId
        /// CurrentPublicKeyId
        /// IsFollowUp
        /// ThreadId
        /// </summary>
        /// <param name="startingRotationState">The state of the rotation when this thread starts updating records.</param>
        /// <param name="progressCallback">Callback used to report rotation progress.</param>
        /// <param name="errorCallback">Callback to report any errors.</param>
        /// <param name="errorResolvedCallback">Callback to report errors that are no longer present.</param>
        /// <param name="cancelToken">A cancellation token for detecting service shutdown.</param>
        protected abstract void DoRotation(KeyRotationRotationState startingRotationState,
            Action<RotationProgressInfo> progressCallback,
            Action<FailedEncryptedData> errorCallback,
            Action<FailedEncryptedData> errorResolvedCallback,
            CancellationToken cancelToken);

        /// <summary>
        /// Event reporting the current complete percentage of this operation in the current Rotation Action Pool.
        /// </summary>
        public event EventHandler<RotationProgressInfo> ProgressEvent;
        /// <summary>
        /// Event reporting an error during execution.
        /// </summary>
        public event EventHandler<FailedEncryptedData> ErrorEvent;
        /// <summary>
        /// Event reporting an error is no longer present.
        /// </summary>
        public event EventHandler<FailedEncryptedData> ErrorResolvedEvent;

        /// <summary>
        /// Binds the private raisers as the callbacks, so DoRotation never touches the events
        /// directly and every report has this action as its sender.
        /// </summary>
        private void RotationTask(KeyRotationRotationState startingRotationState, CancellationToken cancelToken)
        {
            DoRotation(startingRotationState, OnProgress, OnError, OnErrorResolved, cancelToken);
        }
        private void OnProgress(RotationProgressInfo progressInfo)
        {
            // The null-conditional invoke makes reporting a no-op when no handler is subscribed.
            // Handlers run synchronously on the rotation's pool thread, so a slow handler slows
            // the rotation.
            ProgressEvent?.Invoke(this, progressInfo);
        }

        private void OnError(FailedEncryptedData errorInfo)
        {
            // Same rule as progress reporting: nothing is raised without subscribers, and a
            // throwing handler propagates into DoRotation.
            ErrorEvent?.Invoke(this, errorInfo);
        }

        private void OnErrorResolved(FailedEncryptedData errorInfo)
        {
            // Raised only for errors that an earlier rotation reported and that a later pass has
            // now cleared.
            ErrorResolvedEvent?.Invoke(this, errorInfo);
        }
    }
}
