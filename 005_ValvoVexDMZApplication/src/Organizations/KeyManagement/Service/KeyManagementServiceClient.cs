/*
 * Wraps five key-rotation operations on a Thrift service reached over TCP on the local machine,
 * and turns connection and Thrift failures into error-bearing results rather than exceptions. Each
 * public method hands a lambda to ExecuteThriftRequest, which opens a fresh connection through
 * GetApiClient, runs the call, disposes the client and returns the result. The overload with two
 * type parameters adds an AutoMapper step that converts the Thrift KeyRotationResponse into the
 * contract result type. Socket and Thrift exceptions are logged under the method name and recorded
 * on the result, while any other exception reaches the caller.
 */
using System;
using System.Net.Sockets;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Core;
using Thrift;
using Thrift.Protocol;
using Thrift.Transport;

namespace ValvoVex.DMZ.Application.Organizations.KeyManagement.Service
{
    public class KeyManagementServiceClient : Contracts.KeyManagement.Service.IKeyManagementServiceClient
    {
        private readonly IAdvancedLogger _logger;
        private readonly Crosscutting.Contracts.Settings.KeyManagementServiceSettings _settings;

        /// <summary>
        /// The settings object is fetched once here and reused for every connection that
        /// GetApiClient opens.
        /// </summary>
        public KeyManagementServiceClient(IAdvancedLogger logger, Crosscutting.Contracts.IConfigurationProvider configurationProvider)
        {
            _logger = logger;
            _settings = configurationProvider.GetConfiguration<Crosscutting.Contracts.Settings.KeyManagementServiceSettings>();
        }

        #region IKeyManagementServiceClient

        public Contracts.KeyManagement.KeyRotationStatusResult GetStatus(Contracts.KeyManagement.GetKeyRotationStatusRequest request)
        {
            return ExecuteThriftRequest<KeyManagementService.Api.KeyRotationResponse, Contracts.KeyManagement.KeyRotationStatusResult>("KeyManagementServiceClient.GetStatus",
                                                                                                                                        (c) => c.GetStatus(request.OrgId));
        }

        public Contracts.KeyManagement.KeyRotationStatusResult BeginEstimate(Contracts.KeyManagement.BeginKeyRotationEstimateRequest request)
        {
            return ExecuteThriftRequest<KeyManagementService.Api.KeyRotationResponse, Contracts.KeyManagement.KeyRotationStatusResult>("KeyManagementServiceClient.BeginEstimate",
                                                                                                                                        (c) => c.BeginEstimate(request.OrgId));
        }

        public HasErrorResult ClearEstimate(Contracts.KeyManagement.RemoveKeyRotationEstimateRequest request)
        {
            // The Thrift call returns nothing, so success is signalled by a new HasErrorResult
            // that carries no error; any failure is recorded by ExecuteThriftRequest instead.
            return ExecuteThriftRequest<HasErrorResult>("KeyManagementServiceClient.ClearEstimate", (c) =>
            {
                c.ClearEstimate(request.OrgId);
                return new HasErrorResult();
            });
        }

        /// <summary>
        /// This is the one operation that sends a value besides the organization id: the request's
        /// passphrase, passed through unchanged.
        /// </summary>
        public Contracts.KeyManagement.KeyRotationStatusResult BeginRotation(Contracts.KeyManagement.BeginKeyRotationRequest request)
        {
            return ExecuteThriftRequest<KeyManagementService.Api.KeyRotationResponse, Contracts.KeyManagement.KeyRotationStatusResult>("KeyManagementServiceClient.BeginRotation",
                                                                                                                                        (c) => c.BeginRotation(request.OrgId, request.Passphrase));
        }

        public HasErrorResult ClearRotationStatus(Contracts.KeyManagement.RemoveKeyRotationStatusRequest request)
        {
            return ExecuteThriftRequest<HasErrorResult>("KeyManagementServiceClient.ClearRotationStatus", (c) =>
            {
                c.ClearRotationStatus(request.OrgId);
                return new HasErrorResult();
            });
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Opens a new TCP connection to the configured port on the loopback address for every
        /// request. A refused or failed connect throws SocketException from the TcpClient
        /// constructor, and ExecuteThriftRequest catches it.
        /// </summary>
        private KeyManagementService.Api.KeyManagementApi.Client GetApiClient()
        {
            var socket = new TSocket(new TcpClient("127.0.0.1", _settings.ApiServerPort));
            var protocol = new TBinaryProtocol(socket);
            return new KeyManagementService.Api.KeyManagementApi.Client(protocol);
        }

        private TResult ExecuteThriftRequest<TResult>(string methodName, Func<KeyManagementService.Api.KeyManagementApi.Client, TResult> requestAction)
            where TResult : Contracts.Result.IHasErrorResult
        {
            // The result is created before the call so that the catch blocks have an instance to
            // record the error on. TResult therefore needs a public parameterless constructor, or
            // this line throws.
            TResult result = (TResult)Activator.CreateInstance(typeof(TResult));
            {
                try
                {
                    // The client is disposed after each call, so requests share no connection
                    // state.
                    using (KeyManagementService.Api.KeyManagementApi.Client client = GetApiClient())
                    {
                        result = requestAction(client);
                    }
                }
                catch (SocketException ex)
                {
                    // A connection failure is reported as NotReady with code 2800, with the
                    // exception message appended to a fixed text.
                    result.SetError(ErrorType.NotReady, $"ValvoVex Key Management Server is down. Error: {ex.Message}", 2800);
                    _logger.Exception(methodName, ex);
                }
                catch (TException ex)
                {
                    // Any TException, TProtocolException included, is reported as NotReady with
                    // code 100 and its raw message.
                    result.SetError(ErrorType.NotReady, ex.Message, 100);
                    _logger.Exception(methodName, ex);
                }
            }

            return result;
        }

        /// <summary>
        /// Adapts a call that returns a Thrift struct by mapping the response to TResult with the
        /// static AutoMapper mapper, which needs a TThriftResponse-to-TResult map configured. A
        /// mapping exception is neither a socket nor a Thrift exception, so it propagates to the
        /// caller.
        /// </summary>
        private TResult ExecuteThriftRequest<TThriftResponse, TResult>(string methodName, Func<KeyManagementService.Api.KeyManagementApi.Client, TThriftResponse> requestAction)
            where TResult : Contracts.Result.IHasErrorResult
            where TThriftResponse : Thrift.Protocol.TBase
        {
            return ExecuteThriftRequest(methodName, (c) =>
            {
                TThriftResponse response = requestAction(c);
                return AutoMapper.Mapper.Map<TThriftResponse, TResult>(response);
            });
        }

        #endregion
    }
}
