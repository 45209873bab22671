/*
 * Declares a factory that supplies disposable per-organization estimators, each producing an
 * EstimateInfo asynchronously under a cancellation token.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace ValvoVex.DMZ.KeyManagementService.Estimation
{
    public interface IEstimatorFactory
    {
        IEnumerable<IEstimator> GetEstimators(int orgId);
    }

    public interface IEstimator : IDisposable
    {
        Task<EstimateInfo> GetEstimate(CancellationToken cancellationToken);
    }
}
