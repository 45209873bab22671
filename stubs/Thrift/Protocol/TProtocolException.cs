// Stand-in for the old synchronous Apache Thrift C# runtime (the "Thrift" assembly the generated
// code of this project was written against). ApacheThrift 0.25 on NuGet is async-only, so this holds
// only the members the tree calls, written from those callers: binary protocol over TCP.

namespace Thrift.Protocol
{
    public class TProtocolException : TException
    {
        public const int UNKNOWN = 0;
        public const int INVALID_DATA = 1;
        public const int NEGATIVE_SIZE = 2;
        public const int SIZE_LIMIT = 3;
        public const int BAD_VERSION = 4;
        public const int NOT_IMPLEMENTED = 5;
        public const int DEPTH_LIMIT = 6;

        protected int type_ = UNKNOWN;

        public TProtocolException(int type) : this(type, "Protocol error " + type)
        {
        }

        public TProtocolException(int type, string message) : base(message)
        {
            type_ = type;
        }
    }
}
