using System.Reflection;
using System.Runtime.CompilerServices;

[assembly: AssemblyTitle("LocalFsToAzureBlobs")]
[assembly: InternalsVisibleTo("LocalFsToAzureBlobs.Tests")]
