/*
 * Reports the progress of file transfers to a local status server over a Thrift binary-protocol
 * connection on the loopback address. The port and the update interval are read from registry
 * values that have defaults. Init or InitStatusConnection opens the TCP connection and keeps the
 * transport and client in shared fields; Init then makes a transfer id and sends the start record.
 * Update, Complete and End all go through PerformTransferAction, which reopens a closed transport,
 * runs the call, and turns socket and Thrift failures into an error result after closing the
 * transport. Subclasses supply End and decide when an Update is actually sent.
 */
using System;
using System.Globalization;
using System.Net.Sockets;
using Thrift;
using Thrift.Protocol;
using Thrift.Transport;
using ValvoVex.XferStatusServer.StatusApi;
using XferStatusUpdateAPI = ValvoVex.XferStatusServer.StatusApi.XferStatusUpdateAPI;
using TransferDirectionEnum = ValvoVex.DMZ.Application.Contracts.Common.TransferDirectionEnum;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.TransferStatus;
using ValvoVex.DMZ.Application.Contracts.Common;
using ValvoVex.DMZ.Application.Contracts.TransferStatus.Service;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Cryptography;

namespace ValvoVex.DMZ.Application.TransferStatus.Service
{

    public abstract class ActiveTransfersUpdateServiceBase : IActiveTransfersUpdateService
    {
        protected readonly ISILGetMsg I18N;
        protected readonly ILogger Logger;
        /// <summary>
        /// Milliseconds between forwarded progress updates, read once at construction; a
        /// non-numeric registry value makes int.Parse throw from the constructor.
        /// </summary>
        protected readonly int TimeInterval;

        protected ActiveTransfersUpdateServiceBase(ISILGetMsg i18N, ILogger logger)
        {
            I18N = i18N;
            Logger = logger;
            TimeInterval = GetUpdateInterval();
        }

        private const string DB_UPDATE_INTERVAL_MS_VALUE = "XferStatusModuleToServerUpdateMS";
        private const string DB_UPDATE_INTERVAL_DEFAULT_MS = "2000";

        private TTransport _transport;
        private XferStatusUpdateAPI.Client _client;
        private bool _disposed;
        /// <summary>
        /// False until Init or InitStatusConnection has created a transport; until then
        /// PerformTransferAction skips every call.
        /// </summary>
        private bool TransportCreated => _transport != null;

        public abstract ActiveTransferStatusUpdateResult End (long xferId, DateTime timeEnded, int errorCode, string statusMessage, bool integrityVerified);

        public virtual ActiveTransferStatusUpdateResult Init (out long xferId,
            int nodeNum, TransferDirectionEnum direction,
            int orgId, string userId, string userLoginName, string userRealName, string userIp,
            DateTime timeStarted, long resumeAtBytes, long totalBytes, string fileId,
            string filename, string folderId, string folderPath, int folderType,
            string agentBrand, string agentVersion, TransferModuleEnum module)
        {
            try
            {
                // The TcpClient constructor connects at once, so an unreachable server surfaces
                // here as a SocketException.
                var client = new System.Net.Sockets.TcpClient ("127.0.0.1", GetPort());
                _transport = new TSocket (client);
                TProtocol protocol = new TBinaryProtocol (transport: _transport);
                _client = new XferStatusUpdateAPI.Client (protocol);
            }
            catch (SocketException socketException)
            {
                Logger.LogMessage (LogLev.Transfer, @"Cannot connect to XferStatusServer. SocketException: " + socketException.Message);
                // The out parameter must be assigned before returning, so 0 is handed back along
                // with the connection error.
                xferId = 0;
                return new ActiveTransferStatusUpdateResult { Error = CreateConnectionError (socketException) };
            }

            xferId = MakeXferStatusId();

            // GetXferStatusModuleType throws NotSupportedException for an unmapped module. That
            // happens outside any catch, after the connection is made, so the exception reaches
            // the caller.
            var xferStatusInitModel = new XferStatusInitThrift
            {
                XferId = xferId,
                NodeNum = nodeNum,
                FolderType = folderType,
                AgentBrand = agentBrand,
                AgentVersion = agentVersion,
                Direction = (ValvoVex.XferStatusServer.StatusApi.TransferDirectionEnum)direction,
                FileId = fileId,
                Filename = filename,
                FolderId = folderId,
                FolderPath = folderPath,
                ModuleName = GetXferStatusModuleType (module),
                ResumedAtBytes = resumeAtBytes,
                OrgId = orgId,
                TimeStarted = ToThriftDateTimestring (timeStarted),
                TotalBytes = totalBytes,
                UserIP = userIp,
                UserId = userId,
                UserLoginName = userLoginName,
                UserRealName = userRealName
            };

            return PerformTransferAction(() =>
            {
                _client.InitXferStatus(xferStatusInitModel);
            });
        }

        public virtual ActiveTransferStatusUpdateResult Update (long xferId, long currentBytes)
        {
            return PerformTransferAction (() =>
            {
                _client.UpdateXferStatus (xferId, currentBytes);
            });
        }

        public virtual ActiveTransferStatusUpdateResult Complete (long xferId)
        {
            return PerformTransferAction (() =>
            {
                _client.CompleteXferStatus (xferId);
            });
        }

        /// <summary>
        /// Opens the same kind of connection as Init without sending any transfer record, and
        /// returns false instead of an error result when the server cannot be reached.
        /// </summary>
        public virtual bool InitStatusConnection()
        {
            try
            {
                var client = new System.Net.Sockets.TcpClient ("127.0.0.1", GetPort());
                _transport = new TSocket (client);
                TProtocol protocol = new TBinaryProtocol (transport: _transport);
                _client = new XferStatusUpdateAPI.Client (protocol);
            }
            catch (SocketException socketException)
            {
                Logger.LogMessage (LogLev.Transfer, @"Cannot connect to XferStatusServer. SocketException: " + socketException.Message);
                return false;
            }

            return true;
        }

        protected void TransportClose()
        {
            // Closing only an open transport keeps repeated calls harmless. The transport object
            // is kept, so PerformTransferAction can reopen it later.
            if (TransportCreated && _transport.IsOpen)
            {
                _transport.Close ();
            }
        }

        protected ActiveTransferStatusUpdateResult End (long xferId, long lastBytes, System.DateTime timeEnded, int errorCode, string statusMessage, bool integrityVerified)
        {
            return PerformTransferAction (() =>
            {
                // The final byte count is sent before the end record inside one action, so if the
                // update fails the end record is not sent and the single error describes that
                // failure.
                _client.UpdateXferStatus (xferId, lastBytes);
                _client.EndXferStatus (xferId,
                                       ToThriftDateTimestring (timeEnded),
                                       errorCode, statusMessage,
                                       integrityVerified);
            });
        }

        protected virtual long MakeXferStatusId ()
        {
            return RNG.GenerateRandomInt (long.MaxValue);
        }

        private static TransferModuleTypeEnum GetXferStatusModuleType (TransferModuleEnum module)
        {
            switch (module)
            {
                case TransferModuleEnum.Ftp:
                    return TransferModuleTypeEnum.FTP;
                case TransferModuleEnum.Ssh:
                    return TransferModuleTypeEnum.SSH;
                case TransferModuleEnum.Http:
                    // HTTP transfers are reported under the ISAPI module type.
                    return TransferModuleTypeEnum.ISAPI;
                case TransferModuleEnum.Rest:
                    return TransferModuleTypeEnum.REST;
                default:
                    throw new System.NotSupportedException (string.Format("Unsupported module type {0}", module));
            }
        }

        /// <summary>
        /// HH gives 24-hour time and ff keeps the first two fraction digits without rounding, under
        /// the invariant culture; for example, 13:05:07.456 is written as 13:05:07.45.
        /// </summary>
        private static string ToThriftDateTimestring (System.DateTime timeStarted)
        {
            // Convert to 'yyyy-MM-dd hh:mm:ss.mmm' however use '.ff' because FBird only truncates up to .ffff
            return timeStarted.ToString (@"yyyy-MM-dd HH:mm:ss.ff", CultureInfo.InvariantCulture);
        }

        private static int GetPort()
        {
            // Falls back to the literal default when the registry value is absent; a non-numeric
            // value makes int.Parse throw.
            return int.Parse (RegUtility.GetSILRegValueDef (@"XferStatusServerUpdateAPIPort", 3491.ToString()));
        }

        private static int GetUpdateInterval()
        {
            return int.Parse (RegUtility.GetSILRegValueDef (DB_UPDATE_INTERVAL_MS_VALUE, DB_UPDATE_INTERVAL_DEFAULT_MS));
        }

        private ActiveTransferStatusUpdateResult PerformTransferAction (System.Action a)
        {
            var result = new ActiveTransferStatusUpdateResult ();
            // With no transport created, the action is skipped and an error-free result is
            // returned.
            if (!TransportCreated)
            {
                return result;
            }
            try
            {
                // Reopens a transport closed by an earlier failure or by TransportClose, so one
                // failed call does not end reporting.
                if (!_transport.IsOpen)
                {
                    _transport.Open ();
                }

                // Only a SocketException or TException from this call becomes an error result; any
                // other exception propagates to the caller.
                a();
            }
            catch (SocketException socketException)
            {
                result.Error = CreateConnectionError (socketException);
                TransportClose ();
            }
            catch (TException thriftException)
            {
                result.Error = new Error { Description = thriftException.Message, ErrorType = ErrorType.Unhandled };
                TransportClose ();
            }
            return result;
        }

        private Error CreateConnectionError (SocketException socketException)
        {
            var error = new Error ();
            // Code 2800 and type Unhandled mark a connection failure. The description joins a
            // fixed prefix, two localized messages and the socket message.
            error.Description = "ValvoVex Transfer Status " + I18N.GetMsg (90500) + "." + I18N.GetMsg (90501) + @": " + socketException.Message;
            error.ErrorCode = 2800;
            error.ErrorType = ErrorType.Unhandled;
            return error;
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (_disposed)
            {
                return;
            }

            // The client and transport are disposed only on an explicit Dispose; the finalizer
            // path just marks the object as disposed.
            if (disposing)
            {
                _client?.Dispose();
                _transport?.Dispose();
            }

            _disposed = true;
        }

        ~ActiveTransfersUpdateServiceBase()
        {
            Dispose(false);
        }
    }
}
