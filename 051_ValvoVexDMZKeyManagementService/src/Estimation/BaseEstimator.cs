using System.Threading;
using System.Threading.Tasks;

namespace ValvoVex.DMZ.KeyManagementService.Estimation
{
    /// <summary>
    /// Base for per-org estimators; subclasses supply DoEstimation and release their own resources
    /// in Dispose.
    /// </summary>
    public abstract class BaseEstimator : IEstimator
    {
        protected readonly int OrgId;

        protected BaseEstimator(int orgId)
        {
            OrgId = orgId;
        }

        /// <summary>
        /// The token is checked by Task.Run before start and passed to DoEstimation, so
        /// cancellation can surface as a cancelled task.
        /// </summary>
        public Task<EstimateInfo> GetEstimate(CancellationToken cancelToken)
        {
            // kick off the task asynchronously to avoid the UI hanging on this caller while
            // doing estimation that could take a long time
            return Task.Run(() =>
            {
                // perform the subclassed estimation logic
                return DoEstimation(cancelToken);
            }, cancelToken);
        }

        protected abstract EstimateInfo DoEstimation(CancellationToken cancellationToken);

        public virtual void Dispose()
        {
        }
    }
}
