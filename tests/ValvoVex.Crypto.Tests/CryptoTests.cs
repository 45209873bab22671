using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Runtime.Serialization.Formatters.Binary;
using System.Security.Cryptography;
using System.Text;
using ValvoVex.Crypto;
using Xunit;

namespace ValvoVex.Crypto.Tests
{
  // One class, so its tests run one after another: the engine's licence state is per process.
  public class CryptoTests
  {
    private const string LicenseKey = "test-placeholder";

    [DllImport(CryptoEngineName.Library, CallingConvention = CallingConvention.Cdecl)]
    private static extern int StandInSetLicensed(int licensed);

    private static readonly byte[] Data = Encoding.UTF8.GetBytes(string.Concat(Enumerable.Repeat("The quick brown fox jumps. ", 7)));
    private static readonly byte[] Key = Enumerable.Range(1, 32).Select(i => (byte)i).ToArray();
    private static readonly byte[] IV = Enumerable.Range(100, 16).Select(i => (byte)i).ToArray();

    public CryptoTests()
    {
      Assert.Equal(0, StandInSetLicensed(1));
    }

    private static byte[] Run(ICryptoTransform transform, byte[] input)
    {
      using (var output = new MemoryStream())
      {
        using (var stream = new CryptoStream(output, transform, CryptoStreamMode.Write))
        {
          stream.Write(input, 0, 50);
          stream.Write(input, 50, input.Length - 50);
        }
        return output.ToArray();
      }
    }

    private static T RoundTrip<T>(T obj)
    {
      var formatter = new BinaryFormatter();
      using (var buffer = new MemoryStream())
      {
        formatter.Serialize(buffer, obj);
        buffer.Position = 0;
        return (T)formatter.Deserialize(buffer);
      }
    }

    [Fact]
    public void AesCbcEncryptsLikeDotNetAndDecryptsBack()
    {
      using (var aes = new AesValvoVexCrypto(LicenseKey))
      using (var reference = new AesManaged { Mode = CipherMode.CBC, Padding = PaddingMode.PKCS7 })
      {
        // The default Zeros padding goes to the engine as RFC 2040 padding.
        var cipher = Run(aes.CreateEncryptor(Key, IV), Data);
        Assert.Equal(Run(reference.CreateEncryptor(Key, IV), Data), cipher);
        Assert.Equal(Data, Run(aes.CreateDecryptor(Key, IV), cipher));
      }
    }

    [Fact]
    public void AesLeavesTheCallersKeyAndIVUsableAfterDispose()
    {
      var key = Enumerable.Range(1, 32).Select(i => (byte)i).ToArray();
      var iv = Enumerable.Range(100, 16).Select(i => (byte)i).ToArray();
      byte[] cipher;
      using (var aes = new AesValvoVexCrypto(LicenseKey) { Key = key, IV = iv })
        cipher = Run(aes.CreateEncryptor(), Data);
      // Each instance wipes its own copy of the key and IV when disposed, not the caller's arrays.
      using (var aes = new AesValvoVexCrypto(LicenseKey))
        Assert.Equal(Data, Run(aes.CreateDecryptor(key, iv), cipher));
      using (var aes = new AesValvoVexCrypto(LicenseKey))
        Assert.Equal(cipher, Run(aes.CreateEncryptor(key, iv), Data));
    }

    [Fact]
    public void AesEcbWithoutPaddingRoundTripsWholeBlocksOnly()
    {
      var key = Key.Take(16).ToArray();
      var data = Data.Take(96).ToArray();
      using (var aes = new AesValvoVexCrypto(LicenseKey) { Mode = CipherMode.ECB, Padding = PaddingMode.None })
      using (var reference = new AesManaged { Mode = CipherMode.ECB, Padding = PaddingMode.None })
      {
        var cipher = Run(aes.CreateEncryptor(key, null), data);
        Assert.Equal(Run(reference.CreateEncryptor(key, new byte[16]), data), cipher);
        Assert.Equal(data, Run(aes.CreateDecryptor(key, null), cipher));
        var error = Assert.Throws<ApplicationException>(() => Run(aes.CreateEncryptor(key, null), Data.Take(100).ToArray()));
        Assert.Contains("MC_ERROR_BAD_COUNT", error.Message);
      }
    }

    [Fact]
    public void Md5MatchesDotNet()
    {
      using (var md5 = new Md5ValvoVexCrypto(LicenseKey))
      using (var reference = MD5.Create())
        Assert.Equal(reference.ComputeHash(Data), md5.ComputeHash(Data));
    }

    [Fact]
    public void HmacSha256WithKeyLongerThanBlockMatchesDotNet()
    {
      var key = Enumerable.Range(0, 100).Select(i => (byte)(i * 7)).ToArray();
      using (var hmac = new HmacSha256ValvoVexCrypto(LicenseKey, key))
      using (var reference = new HMACSHA256(key))
        Assert.Equal(reference.ComputeHash(Data), hmac.ComputeHash(Data));
    }

    [Fact]
    public void Sha256ResumesAfterSerialization()
    {
      byte[] hash;
      using (var first = new Sha256ValvoVexCrypto(LicenseKey))
      {
        first.TransformBlock(Data, 0, 70, null, 0);
        using (var resumed = RoundTrip(first))
        {
          resumed.TransformFinalBlock(Data, 70, Data.Length - 70);
          hash = resumed.Hash;
        }
      }
      using (var reference = SHA256.Create())
        Assert.Equal(reference.ComputeHash(Data), hash);
    }

    [Fact]
    public void AesEncryptionResumesAfterSerialization()
    {
      using (var aes = new AesValvoVexCrypto(LicenseKey))
      {
        var first = aes.CreateSerializableEncryptor(Key, IV);
        var head = new byte[64];
        var headLength = first.TransformBlock(Data, 0, 40, head, 0);
        var resumed = RoundTrip(first);
        first.Dispose();
        var tail = resumed.TransformFinalBlock(Data, 40, Data.Length - 40);
        resumed.Dispose();
        var cipher = head.Take(headLength).Concat(tail).ToArray();
        Assert.Equal(Data, Run(aes.CreateDecryptor(Key, IV), cipher));
      }
    }

    [Fact]
    public void OperationsFailWhileUnlicensed()
    {
      StandInSetLicensed(0);
      try
      {
        var error = Assert.Throws<ApplicationException>(() => new Md5ValvoVexCrypto(LicenseKey));
        Assert.Contains("MC_ERROR_UNLICENSED", error.Message);
      }
      finally
      {
        StandInSetLicensed(1);
      }
    }
  }
}
