using System;
using System.IO;
using Windows.Services.Iis.Metabase;
using Xunit;

// MSAdminBaseClass against the metabase stand-in (stubs/MSAdminBase), kept in a temporary XML file.
public class MSAdminBaseClassTests : IDisposable
{
    private const int SSL_CERT_HASH_ID = 5506;
    private const int SSL_STORE_NAME_ID = 5511;
    private readonly string file = Path.Combine(Path.GetTempPath(), "metabase-" + Guid.NewGuid().ToString("N") + ".xml");

    public MSAdminBaseClassTests()
    {
        Environment.SetEnvironmentVariable("MSADMINBASE_FILE", file);
    }

    public void Dispose()
    {
        Environment.SetEnvironmentVariable("MSADMINBASE_FILE", null);
        File.Delete(file);
    }

    [Fact]
    public void ValuesWrittenUnderASiteAreReadBackFromTheSavedMetabase()
    {
        byte[] hash = { 0x3a, 0x00, 0xff, 0x10 };
        var writer = new MSAdminBaseClass();
        writer.SetMetabaseData(SSL_CERT_HASH_ID, "/W3SVC/1", hash);
        writer.SetMetabaseData(SSL_STORE_NAME_ID, "/W3SVC/1", "MY");
        writer.SetMetabaseData(1017, "/W3SVC", new[] { "a", "bc" });
        writer.SetMetabaseData(1018, "/W3SVC", 42);

        var reader = new MSAdminBaseClass();
        Assert.Equal(hash, (byte[])reader.GetMetabaseData(SSL_CERT_HASH_ID, "/W3SVC/1"));
        Assert.Equal("MY", reader.GetMetabaseData(SSL_STORE_NAME_ID, "/W3SVC/1"));
        Assert.Equal(new[] { "a", "bc" }, (string[])reader.GetMetabaseData(1017, "/W3SVC"));
        Assert.Equal(42u, reader.GetMetabaseData(1018, "/W3SVC"));
    }

    [Fact]
    public void AValueNeverWrittenReadsAsNull()
    {
        Assert.Null(new MSAdminBaseClass().GetMetabaseData(SSL_CERT_HASH_ID, "/W3SVC/2"));
    }
}
