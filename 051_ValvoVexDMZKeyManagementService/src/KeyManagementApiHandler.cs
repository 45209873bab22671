/*
 * Exposes key rotation operations for an organization over the Thrift KeyManagementApi interface
 * by forwarding each call to an injected IKeyRotationService. Every method follows the same path:
 * log the request at debug level, call the service with the org id, log the status it returns, and
 * map that status to a KeyRotationResponse with the static AutoMapper Mapper. Schedules go the
 * other way, mapped from the Thrift type to the application contract type before they reach the
 * service. Failures are logged under the method name and rethrown unchanged, and the handler keeps
 * no state beyond its two injected dependencies.
 */
using AutoMapper;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.KeyManagementService.Api;
using ValvoVex.DMZ.KeyManagementService.State;
using System;

namespace ValvoVex.DMZ.KeyManagementService
{
    public class KeyManagementApiHandler : KeyManagementApi.Iface
    {
        private readonly ILogger _logger;
        private readonly IKeyRotationService _keyRotationService;

        public KeyManagementApiHandler(
            ILogger logger,
            IKeyRotationService keyRotationService)
        {
            _logger = logger;
            _keyRotationService = keyRotationService;
        }

        /// <summary>
        /// Reads the org's current rotation status without changing it; unlike the other methods,
        /// it logs only after the service returns, so a failed lookup leaves only the exception
        /// entry.
        /// </summary>
        public KeyRotationResponse GetStatus(int orgId)
        {
            try
            {
                var status = _keyRotationService.GetStatus(orgId);
                _logger.Debug($"{nameof(KeyManagementApiHandler.GetStatus)}: Returning current rotation status: {status}");
                // The static Mapper.Map needs a mapping from the service's status type to
                // KeyRotationResponse configured before this runs; otherwise AutoMapper throws,
                // and the catch below logs and rethrows that exception.
                return Mapper.Map<KeyRotationResponse>(status);
            }
            catch(Exception e)
            {
                _logger.Exception(nameof(KeyManagementApiHandler.GetStatus), e);
                // A bare throw rethrows the same exception with its original stack trace after the
                // method name has been logged.
                throw;
            }
        }

        public KeyRotationResponse BeginEstimate(int orgId)
        {
            try
            {
                _logger.Debug($"{nameof(KeyManagementApiHandler.BeginEstimate)}: Starting key rotation estimate for org {orgId}");
                // The status returned here is whatever the service reports once the estimate call
                // returns.
                var status = _keyRotationService.BeginKeyRotationEstimate(orgId);
                _logger.Debug($"{nameof(KeyManagementApiHandler.BeginEstimate)}: Returning new estimate status: {status}");
                return Mapper.Map<KeyRotationResponse>(status);
            }
            catch (Exception e)
            {
                _logger.Exception(nameof(KeyManagementApiHandler.BeginEstimate), e);
                throw;
            }
        }

        /// <summary>
        /// Forwards to CancelEstimate and returns nothing, so a caller that needs the resulting
        /// state has to call GetStatus afterwards.
        /// </summary>
        public void ClearEstimate(int orgId)
        {
            try
            {
                _logger.Debug($"{nameof(KeyManagementApiHandler.ClearEstimate)}: Received ClearEstimate request for org {orgId}");
                _keyRotationService.CancelEstimate(orgId);
            }
            catch (Exception e)
            {
                _logger.Exception(nameof(KeyManagementApiHandler.ClearEstimate), e);
                throw;
            }
        }

        public KeyRotationResponse BeginRotation(int orgId, string newKeyPassphrase, KeyRotationSchedule schedule)
        {
            try
            {
                _logger.Debug($"{nameof(KeyManagementApiHandler.BeginRotation)}: Starting key rotation for org {orgId}");
                // The passphrase goes straight to the service and stays out of both debug lines.
                // The schedule is mapped to the application contract type of the same name, which
                // is why that type is written fully qualified.
                var status = _keyRotationService.BeginKeyRotation(orgId, newKeyPassphrase, Mapper.Map<ValvoVex.DMZ.Application.Contracts.KeyManagement.KeyRotationSchedule>(schedule));
                _logger.Debug($"{nameof(KeyManagementApiHandler.BeginRotation)}: Returning new rotation status: {status}");
                return Mapper.Map<KeyRotationResponse>(status);
            }
            catch (Exception e)
            {
                _logger.Exception(nameof(KeyManagementApiHandler.BeginRotation), e);
                throw;
            }
        }

        public KeyRotationResponse PauseRotation(int orgId)
        {
            try
            {
                _logger.Debug($"{nameof(KeyManagementApiHandler.PauseRotation)}: Received PauseRotation request for org {orgId}");
                // Pause and resume always pass false and the DateTime default to the service, so
                // through this API those two parameters never take other values.
                var status = _keyRotationService.PauseRotation(orgId, false, default(DateTime));
                _logger.Debug($"{nameof(KeyManagementApiHandler.PauseRotation)}: returning current rotation status: {status}");
                return Mapper.Map<KeyRotationResponse>(status);
            }
            catch (Exception e)
            {
                _logger.Exception(nameof(KeyManagementApiHandler.PauseRotation), e);
                throw;
            }
        }

        public KeyRotationResponse ResumeRotation(int orgId)
        {
            try
            {
                _logger.Debug($"{nameof(KeyManagementApiHandler.ResumeRotation)}: Received ResumeRotation request for org {orgId}");
                var status = _keyRotationService.ResumeRotation(orgId, false, default(DateTime));
                _logger.Debug($"{nameof(KeyManagementApiHandler.ResumeRotation)}: returning current rotation status: {status}");
                return Mapper.Map<KeyRotationResponse>(status);
            }
            catch (Exception e)
            {
                _logger.Exception(nameof(KeyManagementApiHandler.ResumeRotation), e);
                throw;
            }
        }

        public KeyRotationResponse SetRotationSchedule(int orgId, KeyRotationSchedule schedule)
        {
            try
            {
                _logger.Debug($"{nameof(KeyManagementApiHandler.SetRotationSchedule)}: Received SetRotationSchedule request for org {orgId}");
                // Uses the same schedule mapping as BeginRotation, and maps the status the service
                // returns back into a response.
                var status = _keyRotationService.SetRotationSchedule(orgId, Mapper.Map<ValvoVex.DMZ.Application.Contracts.KeyManagement.KeyRotationSchedule>(schedule));
                _logger.Debug($"{nameof(KeyManagementApiHandler.SetRotationSchedule)}: returning current rotation status: {status}");
                return Mapper.Map<KeyRotationResponse>(status);
            }
            catch (Exception e)
            {
                _logger.Exception(nameof(KeyManagementApiHandler.SetRotationSchedule), e);
                throw;
            }
        }

        /// <summary>
        /// Forwards to ClearRotationStatus and returns nothing; a caller learns about a failure
        /// only through the rethrown exception.
        /// </summary>
        public void ClearRotationStatus(int orgId)
        {
            try
            {
                _logger.Debug($"{nameof(KeyManagementApiHandler.ClearRotationStatus)}: Received ClearRotationStatus request for org {orgId}");
                _keyRotationService.ClearRotationStatus(orgId);
            }
            catch (Exception e)
            {
                _logger.Exception(nameof(KeyManagementApiHandler.ClearRotationStatus), e);
                throw;
            }
        }

    }
}
