namespace ValvoVex.DMZ.Core.Cryptography
{
    public static partial class Hashing
    {
        /// <summary>
        /// The name newer callers use for ComputeSHA1HashString.
        /// </summary>
        public static string ComputeSha1HashString(byte[] PlainText)
        {
            return ComputeSHA1HashString(PlainText);
        }
    }

    public static partial class RNG
    {
        /// <summary>
        /// A new array of the given number of cryptographically secure random bytes.
        /// </summary>
        public static byte[] GenerateRandomBytes(int count)
        {
            byte[] bytes = new byte[count];
            GetBytes(bytes);
            return bytes;
        }
    }
}
