/*
 * Declares a factory yielding the disposable rotation actions for an organization. Each action
 * rotates from a starting rotation state under cancellation and reports whether more work remains
 * for a given state. It also raises events for progress, failed data and errors later resolved.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.KeyManagementService.State;

namespace ValvoVex.DMZ.KeyManagementService.Rotation
{
    public interface IRotationActionFactory
    {
        IEnumerable<IRotationAction> GetRotationActions(int orgId);
    }

    public interface IRotationAction : IDisposable
    {
        Task Rotate(KeyRotationRotationState startingRotationState, CancellationToken cancelToken);
        bool HasMoreWork(KeyRotationRotationState currentRotationState);

        event EventHandler<RotationProgressInfo> ProgressEvent;
        event EventHandler<FailedEncryptedData> ErrorEvent;
        event EventHandler<FailedEncryptedData> ErrorResolvedEvent;
    }
}
