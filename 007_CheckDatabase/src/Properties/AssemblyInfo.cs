using System.Reflection;
using System.Runtime.CompilerServices;

[assembly: AssemblyTitle("CheckDatabase")]
[assembly: InternalsVisibleTo("CheckDatabase.Tests")]
