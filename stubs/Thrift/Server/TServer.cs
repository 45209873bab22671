// Stand-in for the old synchronous Apache Thrift C# runtime (the "Thrift" assembly the generated
// code of this project was written against). ApacheThrift 0.25 on NuGet is async-only, so this holds
// only the members the tree calls, written from those callers: binary protocol over TCP.

using Thrift.Transport;

namespace Thrift.Server
{
    public abstract class TServer
    {
        protected TProcessor processor;
        protected TServerTransport serverTransport;

        protected TServer(TProcessor processor, TServerTransport serverTransport)
        {
            this.processor = processor;
            this.serverTransport = serverTransport;
        }

        /// <summary>Accepts and serves clients until Stop is called; blocks the calling thread.</summary>
        public abstract void Serve();

        public abstract void Stop();
    }
}
