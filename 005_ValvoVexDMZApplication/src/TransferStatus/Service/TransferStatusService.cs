/*
 * Fetches one page of transfer status from the local status server's reporting interface. Each
 * call opens a fresh Thrift connection on the loopback address, maps the request with AutoMapper's
 * static Mapper, and queries either one organization or all of them. It then maps the response
 * back and closes the transport afterwards. Connection and Thrift failures come back as error
 * results rather than exceptions.
 */
using System;

using AutoMapper;

using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.TransferStatus;
using ValvoVex.DMZ.Application.Contracts.TransferStatus.Service;
using ValvoVex.DMZ.Cryptography.Contracts;
using ValvoVex.XferStatusServer.StatusApi;
using ValvoVex.DMZ.Core;
using Thrift;
using Thrift.Protocol;
using Thrift.Transport;

namespace ValvoVex.DMZ.Application.TransferStatus.Service
{
    public class TransferStatusService : ITransferStatusService
    {
        private readonly ISILGetMsg _i18N;

        private readonly ILogger _logger;

        public TransferStatusService(ISILGetMsg i18N, ILogger logger)
        {
            _i18N = i18N;
            _logger = logger;
        }

        public GetTransferStatusListResult Get(GetTransferStatusListRequest getTransferStatusListRequest, int? orgId)
        {
            var result = new GetTransferStatusListResult();
            TTransport transport = null;
            try
            {
                var socket = new System.Net.Sockets.TcpClient ("127.0.0.1", GetPort());
                transport = new TSocket (socket);
                TProtocol protocol = new TBinaryProtocol (transport: transport);
                var client = new XferStatusReportingAPI.Client (protocol);

                var xferStatusRequest = Mapper.Map<GetTransferStatusListRequest, XferStatusRequest> (getTransferStatusListRequest);

                // A non-null orgId limits the query to that organization; null asks for every
                // organization's transfers.
                result = Mapper.Map<XferStatusResponse, GetTransferStatusListResult>(orgId.HasValue
                    ? client.GetXferStatusForOrg(orgId.Value, xferStatusRequest)
                    : client.GetXferStatusAll(xferStatusRequest));
            }
            catch (System.Net.Sockets.SocketException socketException)
            {
                // Socket failures carry code 2800, matching the reporter's connection error, and
                // the error is set on the empty result created before the connection attempt.
                result.SetError(ErrorType.Unhandled, "ValvoVex Transfer Status " + _i18N.GetMsg (90500) + @".
                                    " + _i18N.GetMsg (90501) + @": " + socketException.Message, 2800);
                _logger.LogMessage (LogLev.Transfer, @"Cannot connect to XferStatusServer. SocketException: " + socketException.Message);
            }
            catch (TException thriftException)
            {
                // Thrift failures are returned with code 100 and the exception message.
                result.SetError(ErrorType.Unhandled, thriftException.Message, 100);
                _logger.LogMessage (LogLev.Transfer, @"TransferStatusService: Thrift Exception: " + thriftException.Message);
            }
            finally
            {
                // Runs on success and failure alike; transport is still null when the connection
                // attempt itself threw.
                if (transport != null && transport.IsOpen)
                {
                    transport.Close();
                }
            }
            return result;
        }

        private static int GetPort()
        {
            // The registry value overrides the literal default port. A non-numeric value makes
            // int.Parse throw, and Get does not catch that exception.
            return int.Parse(RegUtility.GetSILRegValueDef("XferStatusServerReportingAPIPort",
                3492.ToString()));
        }
    }
}
