// Stand-in for the old synchronous Apache Thrift C# runtime (the "Thrift" assembly the generated
// code of this project was written against). ApacheThrift 0.25 on NuGet is async-only, so this holds
// only the members the tree calls, written from those callers: binary protocol over TCP.

using System;
using System.IO;
using System.Net;
using System.Net.Sockets;

namespace Thrift.Transport
{
    /// <summary>
    /// A TCP connection. Built from a connected TcpClient it is open at once; Open after Close
    /// connects again to the same remote end. Writes are buffered until Flush.
    /// </summary>
    public class TSocket : TTransport
    {
        private TcpClient client;
        private Stream inputStream;
        private Stream outputStream;
        private readonly string host;
        private readonly int port;

        public TSocket(TcpClient client)
        {
            this.client = client;
            if (client.Connected)
            {
                var remote = client.Client.RemoteEndPoint as IPEndPoint;
                if (remote != null)
                {
                    host = remote.Address.ToString();
                    port = remote.Port;
                }

                AttachStreams();
            }
        }

        public override bool IsOpen
        {
            get { return client != null && client.Connected && inputStream != null; }
        }

        public override void Open()
        {
            if (IsOpen)
            {
                throw new TTransportException(TTransportException.ExceptionType.AlreadyOpen, "Socket already connected");
            }

            if (string.IsNullOrEmpty(host))
            {
                throw new TTransportException(TTransportException.ExceptionType.NotOpen, "Cannot open null host");
            }

            // A failed connect raises SocketException, which the callers handle as "server unreachable".
            client = new TcpClient(host, port);
            AttachStreams();
        }

        public override void Close()
        {
            if (client != null)
            {
                client.Close();
                client = null;
            }

            inputStream = null;
            outputStream = null;
        }

        public override int Read(byte[] buf, int off, int len)
        {
            // A local copy, since Close may run on another thread (a server stopping).
            Stream stream = inputStream;
            if (stream == null)
            {
                throw new TTransportException(TTransportException.ExceptionType.NotOpen, "Cannot read from null inputstream");
            }

            try
            {
                return stream.Read(buf, off, len);
            }
            catch (IOException ex)
            {
                throw new TTransportException(TTransportException.ExceptionType.Unknown, ex.Message, ex);
            }
            catch (ObjectDisposedException ex)
            {
                throw new TTransportException(TTransportException.ExceptionType.NotOpen, ex.Message, ex);
            }
        }

        public override void Write(byte[] buf, int off, int len)
        {
            Stream stream = outputStream;
            if (stream == null)
            {
                throw new TTransportException(TTransportException.ExceptionType.NotOpen, "Cannot write to null outputstream");
            }

            try
            {
                stream.Write(buf, off, len);
            }
            catch (IOException ex)
            {
                throw new TTransportException(TTransportException.ExceptionType.Unknown, ex.Message, ex);
            }
            catch (ObjectDisposedException ex)
            {
                throw new TTransportException(TTransportException.ExceptionType.NotOpen, ex.Message, ex);
            }
        }

        public override void Flush()
        {
            Stream stream = outputStream;
            if (stream == null)
            {
                throw new TTransportException(TTransportException.ExceptionType.NotOpen, "Cannot flush null outputstream");
            }

            try
            {
                stream.Flush();
            }
            catch (IOException ex)
            {
                throw new TTransportException(TTransportException.ExceptionType.Unknown, ex.Message, ex);
            }
            catch (ObjectDisposedException ex)
            {
                throw new TTransportException(TTransportException.ExceptionType.NotOpen, ex.Message, ex);
            }
        }

        private void AttachStreams()
        {
            NetworkStream stream = client.GetStream();
            inputStream = stream;
            outputStream = new BufferedStream(stream, 8192);
        }
    }
}
