// Stand-in for the old synchronous Apache Thrift C# runtime (the "Thrift" assembly the generated
// code of this project was written against). ApacheThrift 0.25 on NuGet is async-only, so this holds
// only the members the tree calls, written from those callers: binary protocol over TCP.

using System.Collections.Generic;

namespace Thrift.Collections
{
    /// <summary>The set type of Thrift "set&lt;T&gt;" fields.</summary>
    public class THashSet<T> : HashSet<T>
    {
    }
}
