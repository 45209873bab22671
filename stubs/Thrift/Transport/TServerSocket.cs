// Stand-in for the old synchronous Apache Thrift C# runtime (the "Thrift" assembly the generated
// code of this project was written against). ApacheThrift 0.25 on NuGet is async-only, so this holds
// only the members the tree calls, written from those callers: binary protocol over TCP.

using System.Net.Sockets;

namespace Thrift.Transport
{
    /// <summary>Listens on the given TcpListener (the callers bind it to the loopback address).</summary>
    public class TServerSocket : TServerTransport
    {
        private readonly TcpListener server;

        public TServerSocket(TcpListener listener)
        {
            server = listener;
        }

        public override void Listen()
        {
            server.Start();
        }

        public override TTransport Accept()
        {
            try
            {
                return new TSocket(server.AcceptTcpClient());
            }
            catch (SocketException ex)
            {
                throw new TTransportException(TTransportException.ExceptionType.Interrupted, ex.Message, ex);
            }
        }

        public override void Close()
        {
            server.Stop();
        }
    }
}
