// Stand-in for the old synchronous Apache Thrift C# runtime (the "Thrift" assembly the generated
// code of this project was written against). ApacheThrift 0.25 on NuGet is async-only, so this holds
// only the members the tree calls, written from those callers: binary protocol over TCP.

using Thrift.Protocol;

namespace Thrift
{
    /// <summary>
    /// Server side of a service: reads one call from iprot, runs it and writes the reply to oprot.
    /// Returns false when the connection should end.
    /// </summary>
    public interface TProcessor
    {
        bool Process(TProtocol iprot, TProtocol oprot);
    }
}
