// Stand-in for the old synchronous Apache Thrift C# runtime (the "Thrift" assembly the generated
// code of this project was written against). ApacheThrift 0.25 on NuGet is async-only, so this holds
// only the members the tree calls, written from those callers: binary protocol over TCP.

namespace Thrift.Transport
{
    public abstract class TServerTransport
    {
        public abstract void Listen();

        public abstract void Close();

        /// <summary>Waits for the next client and returns its connection.</summary>
        public abstract TTransport Accept();
    }
}
