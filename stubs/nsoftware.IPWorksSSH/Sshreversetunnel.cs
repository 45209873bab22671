// Stand-in for the bundled SSH reverse-tunnel component (its namespace and type names are the ones
// 048 calls; the bundled SSH layer in 064_App stays out of the build). Only the members 048 calls,
// written from that caller, handing the work on to SSH.NET: public-key logon, remote port
// forwarding back to local ports, keep-alive, host key check, and error / disconnect events that
// DoEvents delivers on the caller's thread.

using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.Threading;
using Renci.SshNet;
using Renci.SshNet.Common;

namespace nsoftware.IPWorksSSH
{
    /// <summary>
    /// Client authentication modes. Only public-key logon is used here.
    /// </summary>
    public enum SshreversetunnelSSHAuthModes
    {
        amPublicKey = 2
    }

    /// <summary>
    /// A client key: the bytes of a private key file (PEM / OpenSSH format).
    /// </summary>
    public class Certificate
    {
        private readonly byte[] _encoded;

        public Certificate(byte[] encoded)
        {
            _encoded = encoded;
        }

        internal PrivateKeyFile OpenPrivateKey()
        {
            return new PrivateKeyFile(new MemoryStream(_encoded));
        }
    }

    public class SshreversetunnelSSHServerAuthenticationEventArgs : EventArgs
    {
        internal SshreversetunnelSSHServerAuthenticationEventArgs(string fingerprint)
        {
            Fingerprint = fingerprint;
        }

        /// <summary>MD5 fingerprint of the server's host key, lower-case hex pairs joined by ':'.</summary>
        public string Fingerprint { get; }

        /// <summary>Set by the handler: whether the host key is trusted.</summary>
        public bool Accept { get; set; }
    }

    public class SshreversetunnelErrorEventArgs : EventArgs
    {
        internal SshreversetunnelErrorEventArgs(int errorCode, string description)
        {
            ErrorCode = errorCode;
            Description = description;
        }

        public int ErrorCode { get; }

        public string Description { get; }
    }

    public class SshreversetunnelDisconnectedEventArgs : EventArgs
    {
        internal SshreversetunnelDisconnectedEventArgs(string description)
        {
            Description = description;
        }

        public string Description { get; }
    }

    public class IPWorksSSHSshreversetunnelException : Exception
    {
        public IPWorksSSHSshreversetunnelException(string message, Exception inner) : base(message, inner)
        {
        }
    }

    public class Sshreversetunnel : IDisposable
    {
        /// <summary>Error code for a failure on a local connection made for a forwarded channel.</summary>
        public const int ERROR_LOCAL_CONNECTION = 700;

        /// <summary>Error code for any other SSH failure reported while connected.</summary>
        public const int ERROR_SSH = 1000;

        private const int DO_EVENTS_WAIT_MS = 200;

        public delegate void OnSSHServerAuthenticationHandler(object sender, SshreversetunnelSSHServerAuthenticationEventArgs e);
        public delegate void OnErrorHandler(object sender, SshreversetunnelErrorEventArgs e);
        public delegate void OnDisconnectedHandler(object sender, SshreversetunnelDisconnectedEventArgs e);

        public event OnSSHServerAuthenticationHandler OnSSHServerAuthentication;
        public event OnErrorHandler OnError;
        public event OnDisconnectedHandler OnDisconnected;

        private readonly Dictionary<string, string> _config = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        private readonly BlockingCollection<EventArgs> _events = new BlockingCollection<EventArgs>();
        private readonly List<ForwardedPortRemote> _forwardedPorts = new List<ForwardedPortRemote>();
        private SshClient _client;
        private bool _disconnectReported;

        public SshreversetunnelSSHAuthModes SSHAuthMode { get; set; }

        public string SSHUser { get; set; }

        public Certificate SSHCert { get; set; }

        public string RuntimeLicense { get; set; }

        /// <summary>Seconds a connection attempt or a blocking SSH operation may take.</summary>
        public int Timeout { get; set; }

        /// <summary>
        /// Sets one "name=value" setting and returns "". SSHKeepAliveInterval (seconds) sets the
        /// keep-alive; the others are kept, SSH.NET has no counterpart for them.
        /// </summary>
        public string Config(string configurationString)
        {
            int eq = configurationString.IndexOf('=');
            if (eq < 0)
            {
                return _config.TryGetValue(configurationString.Trim(), out var value) ? value : "";
            }

            _config[configurationString.Substring(0, eq).Trim()] = configurationString.Substring(eq + 1).Trim();
            return "";
        }

        public void SSHLogon(string SSHHost, int SSHPort)
        {
            if (SSHCert == null)
            {
                throw new IPWorksSSHSshreversetunnelException("No SSHCert set for public key logon", null);
            }

            try
            {
                var auth = new PrivateKeyAuthenticationMethod(SSHUser, SSHCert.OpenPrivateKey());
                var connectionInfo = new ConnectionInfo(SSHHost, SSHPort, SSHUser, auth);
                if (Timeout > 0)
                {
                    connectionInfo.Timeout = TimeSpan.FromSeconds(Timeout);
                }

                _client = new SshClient(connectionInfo);
                _client.HostKeyReceived += HandleHostKeyReceived;
                _client.ErrorOccurred += HandleClientError;
                if (_config.TryGetValue("SSHKeepAliveInterval", out var keepAlive) && int.TryParse(keepAlive, out int secs) && secs > 0)
                {
                    _client.KeepAliveInterval = TimeSpan.FromSeconds(secs);
                }

                _disconnectReported = false;
                _client.Connect();
            }
            catch (Exception e) when (e is SshException || e is SocketException || e is IOException)
            {
                throw new IPWorksSSHSshreversetunnelException("SSH logon to " + SSHHost + ":" + SSHPort + " failed: " + e.Message, e);
            }
        }

        /// <summary>
        /// Asks the server to listen on address:port and to send each connection there back
        /// through the tunnel to forwardingHost:forwardingPort on this side.
        /// </summary>
        public void RequestForwarding(string address, int port, string forwardingHost, int forwardingPort)
        {
            try
            {
                var forwardedPort = new ForwardedPortRemote(address, (uint)port, forwardingHost, (uint)forwardingPort);
                forwardedPort.Exception += HandleForwardedPortError;
                _client.AddForwardedPort(forwardedPort);
                forwardedPort.Start();
                _forwardedPorts.Add(forwardedPort);
            }
            catch (Exception e) when (e is SshException || e is SocketException || e is InvalidOperationException)
            {
                throw new IPWorksSSHSshreversetunnelException("Forwarding " + address + ":" + port + " failed: " + e.Message, e);
            }
        }

        /// <summary>
        /// Delivers the queued error and disconnect events on this thread; waits a short while
        /// when there are none. A connection found closed is reported once as a disconnect.
        /// </summary>
        public void DoEvents()
        {
            if (_events.TryTake(out var queued, DO_EVENTS_WAIT_MS))
            {
                Fire(queued);
                while (_events.TryTake(out queued))
                {
                    Fire(queued);
                }
            }

            var client = _client;
            if (client != null && !client.IsConnected && !_disconnectReported)
            {
                _disconnectReported = true;
                OnDisconnected?.Invoke(this, new SshreversetunnelDisconnectedEventArgs(""));
            }
        }

        public void SSHLogoff()
        {
            if (_client == null)
            {
                return;
            }

            _disconnectReported = true;
            try
            {
                foreach (var forwardedPort in _forwardedPorts)
                {
                    if (forwardedPort.IsStarted)
                    {
                        forwardedPort.Stop();
                    }
                }

                _client.Disconnect();
            }
            catch (Exception e) when (e is SshException || e is SocketException || e is ObjectDisposedException)
            {
                throw new IPWorksSSHSshreversetunnelException("SSH logoff failed: " + e.Message, e);
            }
        }

        public void Dispose()
        {
            _disconnectReported = true;
            foreach (var forwardedPort in _forwardedPorts)
            {
                forwardedPort.Dispose();
            }

            _forwardedPorts.Clear();
            _client?.Dispose();
            _client = null;
        }

        private void HandleHostKeyReceived(object sender, HostKeyEventArgs e)
        {
            var args = new SshreversetunnelSSHServerAuthenticationEventArgs(e.FingerPrintMD5);
            OnSSHServerAuthentication?.Invoke(this, args);
            e.CanTrust = args.Accept;
        }

        private void HandleClientError(object sender, ExceptionEventArgs e)
        {
            if (e.Exception is SshConnectionException || e.Exception is SocketException)
            {
                if (!_disconnectReported)
                {
                    _disconnectReported = true;
                    _events.Add(new SshreversetunnelDisconnectedEventArgs(e.Exception.Message));
                }

                return;
            }

            _events.Add(new SshreversetunnelErrorEventArgs(ERROR_SSH, e.Exception.Message));
        }

        private void HandleForwardedPortError(object sender, ExceptionEventArgs e)
        {
            // Failures reaching the local end of a forwarded channel.
            int code = e.Exception is SocketException ? ERROR_LOCAL_CONNECTION : ERROR_SSH;
            _events.Add(new SshreversetunnelErrorEventArgs(code, e.Exception.Message));
        }

        private void Fire(EventArgs e)
        {
            if (e is SshreversetunnelErrorEventArgs error)
            {
                OnError?.Invoke(this, error);
            }
            else if (e is SshreversetunnelDisconnectedEventArgs disconnected)
            {
                OnDisconnected?.Invoke(this, disconnected);
            }
        }
    }
}
