using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;

namespace ValvoVex.Net.Icap
{
    public class IcapClient : IIcapClient, IDisposable
    {
        private const Int32 DEFAULT_PORT = 1344; // 1344 is always the port number to use unless a user specifies otherwise

        public static readonly Encoding NetworkEncoding = Encoding.ASCII;
        public const string NEWLINE = "\r\n";

        private enum IcapMethods
        {
            OPTIONS,
            REQMOD,
            RESPMOD
        }

        #region Encapsulated Header Key/Values
        internal const string ENCAPSULATED_HEADER_NAME = "Encapsulated";
        internal const string ENCAPSULATED_HEADER_REQUEST_HEADER_KEY = "req-hdr";
        internal const string ENCAPSULATED_HEADER_REQUEST_BODY_KEY = "req-body";
        internal const string ENCAPSULATED_HEADER_RESPONSE_HEADER_KEY = "res-hdr";
        internal const string ENCAPSULATED_HEADER_RESPONSE_BODY_KEY = "res-body";
        internal const string ENCAPSULATED_HEADER_OPTIONS_BODY_KEY = "opt-body";
        internal const string ENCAPSULATED_HEADER_NULL_BODY_KEY = "null-body";
        #endregion

        #region Init
        private readonly Uri _icapUri;
        private readonly TcpClient _client;
        public int ConnectionTimeout { get; set; } = 5; // in seconds
        public int MaxConnectionAttempts { get; set; } = 3;
        public int MaxBodyChunkSize { get; set; } = 49152; // chunk size to use when sending body data over to the ICAP service
        public bool AllowNoContentResult { get; set; } = true;
        public bool IsPreview { get; set; } = true;
        private NetworkStream _netstream;
        #endregion

        #region Public Properties
        public int SendTimeout
        {
            get { return _client.SendTimeout; }
            set { _client.SendTimeout = value; }
        }
        public int ReceiveTimeout
        {
            get { return _client.ReceiveTimeout; }
            set { _client.ReceiveTimeout = value; }
        }
        public int PreviewCount { get; set; } // Used to tell the server how large of a file/body preview we are asking for
        public IDictionary<string, string> CustomHeaders { get; } = new Dictionary<string, string>();
        public bool DataAvailable { get { return _netstream?.DataAvailable ?? false; }}
        #endregion

        #region Constructor
        public IcapClient(Uri uri)
        {
            _icapUri = uri;
            _client = new TcpClient();
        }
        public IcapClient(string uri)
            : this(new Uri(uri))
        {}
        #endregion

        #region Connection
        /// <summary>
        /// Connects to the ICAP host specified in the <see cref="Uri"/> via the constructor
        /// </summary>
        /// <exception cref="TimeoutException">If we cannot connect to the host within ConnectionTimeout</exception>
        /// <exception cref="SocketException">Based on the underlying <see cref="TcpClient"/> implementation if the connect fails (or we exceed MaxConnectionAttempts)</exception>
        public void Connect()
        {
            string icaphost = _icapUri.Host;
            var icapPort = _icapUri.Port < 0 ? DEFAULT_PORT : _icapUri.Port;

            for (int i = 1; i <= MaxConnectionAttempts; ++i)
            {
                try
                {
                    var isConnected = _client.ConnectAsync(icaphost, icapPort).Wait(ConnectionTimeout * 1000);
                    if (!isConnected)
                        throw new TimeoutException(string.Format("Failed to connect to ICAP host {0} on port {1} within {2} second(s).", icaphost, icapPort, ConnectionTimeout));
                    break;
                }
                catch (AggregateException e)
                {
                    if (i == MaxConnectionAttempts)
                        throw e.GetBaseException();
                }
            }

            _netstream = _client.GetStream();
        }
        #endregion

        #region Send Requests
        /// <summary>
        /// Send an ICAP OPTION request
        /// </summary>
        public void Options()
        {
            var icapheader = MakeBasicIcapHeaderString(IcapMethods.OPTIONS);
            WriteString(icapheader);
        }

        /// <summary>
        /// Initiate an ICAP REQMOD call
        /// </summary>
        /// <param name="RequestHeaders">HTTP Request Headers</param>
        /// <param name="WithBody">Indicates whether request body will be sent after headers</param>
        /// <returns>
        /// If WithBody is true a <see cref="IcapWritableBodyStream"/> is returned otherwise null is returned.
        /// </returns>
        public Stream ReqMod(string RequestHeaders, bool WithBody)
        {
            NormalizeHeaders(ref RequestHeaders);

            var icapheader = MakeEncapsulatedIcapHeaderString(IcapMethods.REQMOD,
                                MakeReqModEncapsulatedHeaderValue(RequestHeaders, WithBody))
                                + RequestHeaders;

            WriteString(icapheader);

            if (!WithBody)
                return null;

            return new IcapWritableBodyStream(_netstream, IsPreview, PreviewCount, MaxBodyChunkSize);
        }

        /// <summary>
        /// Initiate an ICAP RESPMOD call
        /// </summary>
        /// <param name="RequestHeaders">HTTP Request Headers (optional)</param>
        /// <param name="ResponseHeaders">HTTP Response Headers</param>
        /// <param name="WithBody">Indicates whether response body will be sent after headers</param>
        /// <returns>
        /// If WithBody is true a <see cref="IcapWritableBodyStream"/> is returned otherwise null is returned.
        /// </returns>
        public Stream RespMod(string RequestHeaders, string ResponseHeaders, bool WithBody)
        {
            NormalizeHeaders(ref RequestHeaders);
            NormalizeHeaders(ref ResponseHeaders);

            var icapheader = MakeEncapsulatedIcapHeaderString(IcapMethods.RESPMOD,
                                MakeRespModEncapsulatedHeaderValue(RequestHeaders, ResponseHeaders, WithBody))
                                + RequestHeaders + ResponseHeaders;

            WriteString(icapheader);

            if (!WithBody)
                return null;

            return new IcapWritableBodyStream(_netstream, IsPreview, PreviewCount, MaxBodyChunkSize);
        }

        /// <summary>
        /// Gets the last ICAP request's response.
        /// </summary>
        public IcapResponse GetResponse()
        {
            return new IcapResponse(_netstream);
        }

        public void Close()
        {
            if (_client.Connected)
            {
                _netstream.Close();
                _client.Close();
            }
        }

        public void Dispose()
        {
            Close();
            _client?.Dispose();
            _netstream?.Dispose();
        }

        private static void NormalizeHeaders(ref string headers)
        {
            if (string.IsNullOrEmpty(headers)) return;

            while (!headers.EndsWith(NEWLINE + NEWLINE))
                headers += NEWLINE;
        }
        #endregion

        #region ICAP Encapsulated Header Making
        private static string MakeReqModEncapsulatedHeaderValue(string RequestHeaders, bool WithBody)
        {
            int currOffset = 0;
            List<string> parts = new List<string>();

            // Make the Request-Header part
            if (!string.IsNullOrEmpty(RequestHeaders))
            {
                parts.Add(string.Format("{0}={1}", IcapClient.ENCAPSULATED_HEADER_REQUEST_HEADER_KEY, currOffset));
                currOffset += RequestHeaders.Length;
            }

            // Add Request-Body part
            parts.Add((WithBody ? IcapClient.ENCAPSULATED_HEADER_REQUEST_BODY_KEY : IcapClient.ENCAPSULATED_HEADER_NULL_BODY_KEY)
                        + "=" + currOffset.ToString());

            return MakeEncapsulatedHeaderString(parts);
        }

        private static string MakeRespModEncapsulatedHeaderValue(string RequestHeaders, string ResponseHeaders, bool WithBody)
        {
            int currOffset = 0;
            List<string> parts = new List<string>();

            // Make the Request-Header part
            if (!string.IsNullOrEmpty(RequestHeaders))
            {
                parts.Add(string.Format("{0}={1}", IcapClient.ENCAPSULATED_HEADER_REQUEST_HEADER_KEY, currOffset));
                currOffset += RequestHeaders.Length;
            }

            // Make the Response-Header part
            if (!string.IsNullOrEmpty(ResponseHeaders))
            {
                parts.Add(string.Format("{0}={1}", IcapClient.ENCAPSULATED_HEADER_RESPONSE_HEADER_KEY, currOffset));
                currOffset += ResponseHeaders.Length;
            }

            // Add Response-Body part
            parts.Add((WithBody ? IcapClient.ENCAPSULATED_HEADER_RESPONSE_BODY_KEY : IcapClient.ENCAPSULATED_HEADER_NULL_BODY_KEY)
                        + "=" + currOffset.ToString());

            return MakeEncapsulatedHeaderString(parts);
        }

        private static string MakeEncapsulatedHeaderString(IEnumerable<string> encapsulatedHeaderValues)
        {
            return string.Join(", ", encapsulatedHeaderValues);
        }
        #endregion

        #region ICAP Header Making
        private ICollection<String> MakeBasicIcapHeaders(IcapMethods method)
        {
            List<string> headers = new List<string>
            {
                // First line is the ICAP service endpoint (url) and the ICAP method
                string.Format("{0} {1} ICAP/1.0", method.ToString(), _icapUri),

                // Second line is required by RFC: https://tools.ietf.org/html/rfc3507#section-4.2 and https://tools.ietf.org/html/rfc2616#section-14.23
                "Host: " + _icapUri.Host
            };
            headers.AddRange(CustomHeaders.Select(kvp => kvp.Key + ": " + kvp.Value));

            if (AllowNoContentResult)
                headers.Add("Allow: 204");

            if (IsPreview)
                headers.Add(string.Format("Preview: {0}", PreviewCount));

            return headers;
        }

        private IEnumerable<string> MakeEncapsulatedIcapHeaders(IcapMethods method, string encapsulatedHeaderValue)
        {
            var headers = MakeBasicIcapHeaders(method);
            headers.Add(IcapClient.ENCAPSULATED_HEADER_NAME + ": " + encapsulatedHeaderValue);
            return headers;
        }

        private static string MakeIcapHeaderString(IEnumerable<string> headers)
        {
            return string.Join(IcapClient.NEWLINE, headers) + IcapClient.NEWLINE + IcapClient.NEWLINE;
        }

        private string MakeBasicIcapHeaderString(IcapMethods method)
        {
            return MakeIcapHeaderString(MakeBasicIcapHeaders(method));
        }

        private string MakeEncapsulatedIcapHeaderString(IcapMethods method, string encapsulatedHeaderValue)
        {
            return MakeIcapHeaderString(MakeEncapsulatedIcapHeaders(method, encapsulatedHeaderValue));
        }
        #endregion

        #region Stream Writers
        private void WriteString(string str)
        {
            if (!string.IsNullOrEmpty(str))
            {
                if (!_client.Connected || _netstream == null)
                    throw new ApplicationException("Cannot write to network stream before client is connected.");

                byte[] icapbytes = IcapClient.NetworkEncoding.GetBytes(str);
                _netstream.Write(icapbytes, 0, icapbytes.Length);
            }
        }
        #endregion
    }
}
