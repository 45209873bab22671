using System.Runtime.InteropServices;
using ValvoVex.Net.Radius;
using Xunit;

namespace ValvoVex.Net.Radius.Tests
{
  // Needs the freeradius that setup.sh starts: test client and user on 127.0.0.1:18121.
  public class RadiusClientTests
  {
    private const string Host = "127.0.0.1";
    private const int Port = 18121;
    private const string Secret = "vv-radius-test-secret";

    [DllImport(CryptoEngineName.Library, CallingConvention = CallingConvention.Cdecl)]
    private static extern int StandInSetLicensed(int licensed);

    public RadiusClientTests()
    {
      Assert.Equal(0, StandInSetLicensed(1));
    }

    [Fact]
    public void AuthenticateUserAcceptsTheRightPassword()
    {
      var client = new RadiusClient(Host, Port, Secret);
      Assert.True(client.AuthenticateUser("vvradiususer", "vv-radius-password", out var denied));
      Assert.False(denied);
    }

    [Fact]
    public void AuthenticateUserDeniesAWrongPassword()
    {
      var client = new RadiusClient(Host, Port, Secret);
      Assert.False(client.AuthenticateUser("vvradiususer", "not-the-password", out var denied));
      Assert.True(denied);
    }
  }
}
