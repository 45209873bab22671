namespace ValvoVex.DMZ.KeyManagementServiceClient
{
    using System;
    using System.Net.Sockets;

    using AutoMapper;

    using ValvoVex.DMZ.Application.Contracts.KeyManagement;
    using ValvoVex.DMZ.Application.Contracts.KeyManagement.Service;
    using ValvoVex.DMZ.Application.Contracts.Result;
    using ValvoVex.DMZ.Application.Contracts.Result.Errors;
    using ValvoVex.DMZ.Core;
    using ValvoVex.DMZ.Crosscutting.Contracts;
    using ValvoVex.DMZ.Crosscutting.Contracts.Settings;
    using ValvoVex.DMZ.KeyManagementService.Api;

    using Thrift;
    using Thrift.Protocol;
    using Thrift.Transport;

    /// <summary>
    /// Calls the key management service over Thrift and turns connection and service failures into
    /// error results instead of exceptions, logging each under the calling method's name.
    /// </summary>
    public class KeyManagementServiceClient : IKeyManagementServiceClient
    {
        private readonly ILogger _logger;
        private readonly KeyManagementServiceSettings _settings;

        public KeyManagementServiceClient(
            ILogger logger,
            ValvoVex.DMZ.Crosscutting.Contracts.IConfigurationProvider configurationProvider)
        {
            _logger = logger;
            
            // Settings are read once here; a port change takes effect only for clients created
            // afterwards.
            _settings = configurationProvider.GetConfiguration<KeyManagementServiceSettings>();
        }

        /// <summary>
        /// Gets key rotation status.
        /// </summary>
        /// <param name="request">Status request parameters.</param>
        /// <returns>Status of the key rotation for the passed organisation.</returns>
        public KeyRotationStatusResult GetStatus(GetKeyRotationStatusRequest request)
        {
            // Execute Thrift request
            return this.ExecuteThriftRequest<KeyRotationResponse, KeyRotationStatusResult>(
                "KeyManagementServiceClient.GetStatus",
                c => c.GetStatus(request.OrgId));
        }

        /// <summary>
        /// Begins a key rotation estimate for the passed organisation.
        /// </summary>
        /// <param name="request">The begin rotation estimate request parameters.</param>
        /// <returns>Current key rotation status.</returns>
        public KeyRotationStatusResult BeginEstimate(BeginKeyRotationEstimateRequest request)
        {
            // Execute Thrift request
            return this.ExecuteThriftRequest<KeyRotationResponse, KeyRotationStatusResult>(
                "KeyManagementServiceClient.BeginEstimate",
                c => c.BeginEstimate(request.OrgId));
        }

        /// <summary>
        /// Removes the key rotation estimate record.
        /// </summary>
        /// <param name="request">Remove key rotation estimate request parameters.</param>
        /// <returns>Result holding any error.</returns>
        public HasErrorResult ClearEstimate(RemoveKeyRotationEstimateRequest request)
        {
            // Execute Thrift request
            var result = this.ExecuteThriftRequest<HasErrorResult>(
                "KeyManagementServiceClient.ClearEstimate",
                c =>
                {
                    // The Thrift call returns nothing; success is an empty result with no error
                    // set, and any failure is filled in by ExecuteThriftRequest.
                    c.ClearEstimate(request.OrgId);
                    return new HasErrorResult();
                });

            return result;
        }

        /// <summary>
        /// Begins the key rotation with the passed passphrase and schedule.
        /// </summary>
        /// <param name="request">The request object.</param>
        /// <returns>Current key rotation status.</returns>
        public KeyRotationStatusResult BeginRotation(BeginKeyRotationRequest request)
        {
            // Execute Thrift request
            var result = this.ExecuteThriftRequest<KeyRotationResponse, KeyRotationStatusResult>(
                "KeyManagementServiceClient.BeginRotation",
                c => c.BeginRotation(
                    request.OrgId,
                    request.Passphrase,
                    Mapper.Map<ValvoVex.DMZ.Application.Contracts.KeyManagement.KeyRotationSchedule, ValvoVex.DMZ.KeyManagementService.Api.KeyRotationSchedule>(
                        request.Schedule)));

            return result;
        }
      
        /// <summary>
        /// Pauses the key rotation.
        /// </summary>
        /// <param name="request">Pause key rotation request parameters.</param>
        /// <returns>Current key rotation status.</returns>
        public KeyRotationStatusResult PauseRotation(PauseKeyRotationRequest request)
        {
            // Execute Thrift request
            return this.ExecuteThriftRequest<KeyRotationResponse, KeyRotationStatusResult>(
                "KeyManagementServiceClient.PauseRotation",
                c => c.PauseRotation(request.OrgId));
        }

        /// <summary>
        /// Resumes a paused key rotation.
        /// </summary>
        /// <param name="request">Resume key rotation request parameters.</param>
        /// <returns>Current key rotation status.</returns>
        public KeyRotationStatusResult ResumeRotation(ResumeKeyRotationRequest request)
        {
            // Execute Thrift request
            return this.ExecuteThriftRequest<KeyRotationResponse, KeyRotationStatusResult>(
                "KeyManagementServiceClient.ResumeRotation",
                c => c.ResumeRotation(request.OrgId));
        }

        /// <summary>
        /// Sets the key rotation schedule.
        /// </summary>
        /// <param name="request">Set rotation schedule request parameters.</param>
        /// <returns>Current key rotation status.</returns>
        public KeyRotationStatusResult SetRotationSchedule(SetRotationScheduleRequest request)
        {
            // Execute Thrift request
            var result = this.ExecuteThriftRequest<KeyRotationResponse, KeyRotationStatusResult>(
                "KeyManagementServiceClient.SetRotationSchedule",
                c => c.SetRotationSchedule(
                    request.OrgId,
                    Mapper.Map<ValvoVex.DMZ.Application.Contracts.KeyManagement.KeyRotationSchedule, ValvoVex.DMZ.KeyManagementService.Api.KeyRotationSchedule>(
                        request.Schedule)));

            return result;
        }

        /// <summary>
        /// Removes the rotation status record.
        /// </summary>
        /// <param name="request">Remove key rotation status request parameters.</param>
        /// <returns>Result holding any error.</returns>
        public HasErrorResult ClearRotationStatus(RemoveKeyRotationStatusRequest request)
        {
            // Execute Thrift request
            var result = this.ExecuteThriftRequest<HasErrorResult>(
                "KeyManagementServiceClient.ClearRotationStatus",
                c =>
                {
                    // As with ClearEstimate, reaching the next line means the service accepted the
                    // call.
                    c.ClearRotationStatus(request.OrgId);
                    return new HasErrorResult();
                });

            return result;
        }
        
        /// <summary>
        /// Gets the API client.
        /// </summary>
        /// <returns>API client.</returns>
        private KeyManagementApi.Client GetApiClient()
        {
            // Always connects to the loopback address, so the key management service must run on
            // the same machine; only the port comes from settings. Constructing the TcpClient
            // connects at once, so an unreachable service raises SocketException here, inside the
            // caller's try block.
            var transport = new TSocket(new TcpClient("127.0.0.1", this._settings.ApiServerPort));
            var protocol = new TBinaryProtocol(transport);
            return new KeyManagementApi.Client(protocol);
        }

        private TResult ExecuteThriftRequest<TResult>(
            string methodName,
            Func<KeyManagementApi.Client, TResult> requestAction) where TResult : IHasErrorResult
        {
            // Started from a fresh TResult so every catch below has an object to record its error
            // on; TResult therefore needs a public parameterless constructor, or this line throws
            // before any request is sent.
            TResult response = (TResult)Activator.CreateInstance(typeof(TResult));
            try
            {
                // One new TCP connection per request; disposing the client here releases it
                // whether the request returns or throws.
                using (var client = this.GetApiClient())
                {
                    response = requestAction(client);
                }
            }
            catch (SocketException ex)
            {
                // A SocketException means the local service could not be reached, so it is
                // reported as a server-down message with code 2800 rather than rethrown; the error
                // type passed here is Ok, as in the generic Thrift case below.
                response.SetError(ErrorType.Ok, "ValvoVex Key Management Server is down. Error: " + ex.Message, 2800);
                _logger.Exception(methodName, ex);
            }
            catch (ValvoVex.DMZ.KeyManagementService.Api.InvalidOperationException ex)
            {
                response.SetError(ErrorType.ValidationError, ex.Message, 4020);
                _logger.Exception(methodName, ex);
            }
            catch (TException ex)
            {
                response.SetError(ErrorType.Ok, ex.Message, 100);
                _logger.Exception(methodName, ex);
            }

            // Exceptions other than the three caught types propagate to the caller and are not
            // logged here.
            return response;
        }

        /// <summary>
        /// Overload for calls that return a Thrift response object: AutoMapper converts it to
        /// TResult, so a map from TThriftResponse to TResult must be configured or mapping throws
        /// inside the request.
        /// </summary>
        private TResult ExecuteThriftRequest<TThriftResponse, TResult>(
            string methodName,
            Func<KeyManagementApi.Client, TThriftResponse> requestAction) where TThriftResponse : TBase where TResult : IHasErrorResult
        {
            return this.ExecuteThriftRequest<TResult>(
                methodName,
                c =>
                {
                    var apiResponse = requestAction(c);
                    return Mapper.Map<TThriftResponse, TResult>(apiResponse);
                });
        }
    }
}
