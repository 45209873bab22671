using ValvoVex.Net.Radius;
using Xunit;

namespace ValvoVex.Net.Radius.Tests
{
  public class RadiusPacketTests
  {
    [Fact]
    public void AVendorAttributeWithAVendorLengthUnderTwoIsNotFound()
    {
      // Access-Accept, 29 bytes: the header and one Vendor-Specific attribute (vendor 1273, type 1)
      // whose vendor length byte is 1, less than its own type and length bytes.
      var bytes = new byte[29];
      bytes[0] = RadiusPacket.RadiusCode_AccessAccept;
      bytes[1] = 1;
      bytes[3] = 29;
      new byte[] { RadiusPacket.AttrType_VendorSpecific, 9, 0, 0, 0x04, 0xf9, 1, 1, (byte)'x' }.CopyTo(bytes, 20);
      var packet = new RadiusPacket();
      Assert.False(packet.FromBytes(bytes));

      string value = null;
      Assert.False(packet.GetVendorAttr(RadiusPacket.VendorID_ZenbeZo, 1, ref value));
      Assert.Equal("", value);
    }
  }
}
