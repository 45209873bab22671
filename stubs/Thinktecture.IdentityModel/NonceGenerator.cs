// Stand-in for Thinktecture.IdentityModel's Hawk nonce generator (not served by any registry here):
// a nonce of random letters and digits, as 068's DeepLinkPKCE asks for one.
using System.Security.Cryptography;
using System.Text;

namespace Thinktecture.IdentityModel.Http.Hawk.Core.Helpers
{
    public static class NonceGenerator
    {
        private const string Chars = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789";

        /// <summary>A nonce of <paramref name="length"/> random letters and digits.</summary>
        public static string Generate(int length)
        {
            var bytes = new byte[length];
            using (var rng = RandomNumberGenerator.Create())
                rng.GetBytes(bytes);
            var nonce = new StringBuilder(length);
            foreach (byte b in bytes)
                nonce.Append(Chars[b % Chars.Length]);
            return nonce.ToString();
        }
    }
}
