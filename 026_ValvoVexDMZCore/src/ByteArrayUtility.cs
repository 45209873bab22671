/*
 * Offers byte-array helpers for joining, slicing, clearing and comparing arrays, along with
 * conversions between byte arrays and other forms. Integers are converted to and from
 * little-endian bytes, with the lowest byte first. Hex strings are converted in both directions.
 * Base32 uses the RFC 4648 alphabet with '=' padding. The nested Convert class is stateless, and
 * ToBase32 uses FillWithZeroes to reset its working block.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace ValvoVex.DMZ.Core
{

    public static class ByteArrayUtility
    {
        /// <summary>
        /// Allocates the stream with the summed length up front, then copies each source in
        /// argument order; a null entry in sources throws.
        /// </summary>
        public static byte[] Concat(params byte[][] sources)
        {
            using (var result = new MemoryStream(sources.Sum(ba => ba.Length)))
            {
                foreach (byte[] arr in sources)
                {
                    result.Write(arr, 0, arr.Length);
                }
                return result.ToArray();
            }
        }

        /// <summary>
        /// Returns a new copy; with length 0 the source is never read, so offset may equal
        /// source.Length and an empty array comes back.
        /// </summary>
        public static byte[] Slice(byte[] source, int offset, int length)
        {
            var result = new byte[length];
            if (length > 0)
            {
                Array.Copy(source, offset, result, 0, length);
            }
            return result;
        }

        public static byte[] Slice(byte[] source, int offset)
        {
            // Takes everything from offset to the end, e.g. a 10-byte source with offset 4 yields
            // 6 bytes.
            return Slice(source, offset, source.Length - offset);
        }

        public static void FillWithZeroes(byte[] bytes)
        {
            Array.Clear(bytes, 0, bytes.Length);
        }

        /// <summary>
        /// Compares by content, not by reference; both arrays must be non-null because Length is
        /// read before anything else.
        /// </summary>
        public static bool Equal(byte[] array1, byte[] array2)
        {
            if (array1.Length != array2.Length)
            {
                return false;
            }
            if (array1.Length == 0)
            {
                return true;
            }
            for (int i = 0; i < array1.Length; i++)
            {
                if (array1[i] != array2[i])
                {
                    return false;
                }
            }
            return true;
        }

        public static class Convert
        {
            /// <summary>
            /// Little-endian: shifting by 0 then 8 bits puts the low byte first, e.g. 0x0102
            /// becomes {0x02, 0x01}.
            /// </summary>
            public static byte[] FromInt16(short value)
            {
                var result = new byte[2];
                for (int i = 0; i < 2; i++)
                {
                    result[i] = (byte)(value >> (i * 8) & 0xFF);
                }
                return result;
            }

            /// <summary>
            /// Reads only value[0] and value[1], treating index 0 as the low byte, which matches
            /// FromInt16.
            /// </summary>
            public static short ToInt16(byte[] value)
            {
                short result = 0;
                for (int i = 0; i < 2; i++)
                {
                    result += (short)(value[i] << (i * 8));
                }
                return result;
            }

            /// <summary>
            /// FromInt32(0x01020304) gives {0x04, 0x03, 0x02, 0x01}, and ToInt32 rebuilds the value
            /// from that order.
            /// </summary>
            public static byte[] FromInt32(int value)
            {
                var result = new byte[4];
                for (int i = 0; i < 4; i++)
                {
                    result[i] = (byte)(value >> (i * 8) & 0xFF);
                }
                return result;
            }

            public static int ToInt32(byte[] value)
            {
                int result = 0;
                for (int i = 0; i < 4; i++)
                {
                    result += value[i] << (i * 8);
                }
                return result;
            }

            public static byte[] FromInt64(long value)
            {
                var result = new byte[8];
                for (int i = 0; i < 8; i++)
                {
                    result[i] = (byte)(value >> (i * 8) & 0xFF);
                }
                return result;
            }

            /// <summary>
            /// Each byte is widened to long before shifting, so shifts of 32 to 56 bits land in the
            /// upper half instead of wrapping as an int shift would.
            /// </summary>
            public static long ToInt64(byte[] value)
            {
                long result = 0;
                for (int i = 0; i < 8; i++)
                {
                    result += ((long)value[i]) << (i * 8);
                }
                return result;
            }

            /// <summary>
            /// Strips all spaces, then parses two characters at a time, e.g. "0A FF" becomes {0x0A,
            /// 0xFF}; an odd length or a non-hex pair makes Substring or Parse fail, and that
            /// surfaces as ArgumentException.
            /// </summary>
            public static byte[] FromHex(string hex)
            {
                while (hex.Contains(" "))
                {
                    hex = hex.Replace(" ", string.Empty);
                }
                using (var ms = new MemoryStream(hex.Length / 2))
                {
                    for (int i = 0; i < hex.Length; i += 2)
                    {
                        try
                        {
                            ms.WriteByte(byte.Parse(hex.Substring(i, 2), NumberStyles.HexNumber));
                        }
                        catch
                        {
                            throw new ArgumentException("Not a valid hex string.");
                        }
                    }
                    return ms.ToArray();
                }
            }

            public static string ToHex(byte[] bytes)
            {
                return ToHex(bytes, string.Empty);
            }

            public static string ToHex(byte[] bytes, string separator)
            {
                // Each byte becomes uppercase hex padded to two digits, and the joined string is
                // then lowercased as a whole, separator included; {0x0A, 0xFF} with ":" gives
                // "0a:ff".
                return String.Join(separator, Array.ConvertAll(bytes, b => b.ToString("X").PadLeft(2, '0'))).ToLower();
            }

            const char base32padchar = '=';
            const int base32blocksize = 5;
            const int base32charblocksize = 8;

            private static char[] getBase32Chars()
            {
                return new char[] {
                    'A','B','C','D','E','F','G','H',
                    'I','J','K','L','M','N','O','P',
                    'Q','R','S','T','U','V','W','X',
                    'Y','Z','2','3','4','5','6','7'
                };
            }

            /// <summary>
            /// Null or empty input gives an empty array, and other input must be whole 8-character
            /// groups. The count of trailing '=' sets how many of the final group's 5 bytes are
            /// dropped: 1 pad drops 1, 3 drops 2, 4 drops 3, 6 drops 4. Any other count throws.
            /// </summary>
            public static byte[] FromBase32(string encstr)
            {
                if (string.IsNullOrEmpty(encstr))
                {
                    return new byte[0];
                }
                if (encstr.Length % 8 != 0)
                {
                    throw new ArgumentException("Invalid string length");
                }
                encstr = encstr.ToUpperInvariant();
                int outputlen = encstr.Length / 8 * 5;
                int padcount = 0;
                for (int i = encstr.Length - 1; i >= 0; i--)
                {
                    if (encstr[i] != base32padchar)
                    {
                        break;
                    }
                    padcount++;
                }
                switch (padcount)
                {
                    case 0:
                        break;
                    case 1:
                        outputlen -= 1;
                        break;
                    case 3:
                        outputlen -= 2;
                        break;
                    case 4:
                        outputlen -= 3;
                        break;
                    case 6:
                        outputlen -= 4;
                        break;
                    default:
                        throw new ArgumentException("Invalid padding length");
                }
                var output = new byte[outputlen];
                var base32chars = getBase32Chars();
                int encoffset = 0;
                int outputoffset = 0;
                // Writes are ignored once outputlen bytes exist, so the zero bits decoded from pad
                // characters never reach the output.
                Action<int> outputNext = (b) => { if (outputoffset < outputlen) output[outputoffset++] = (byte)b; };
                do
                {
                    var enchunk = encstr.Substring(encoffset, 8);
                    encoffset += 8;
                    int working = 0;
                    for (int i = 0; i < 8; i++)
                    {
                        int offset;
                        char c = enchunk[i];
                        // A pad character counts as value 0 so the bit assembly below can run
                        // unchanged across a padded last group.
                        if (c == base32padchar)
                        {
                            offset = 0;
                        }
                        else
                        {
                            offset = Array.IndexOf(base32chars, c);
                            if (offset < 0)
                            {
                                throw new ArgumentException("Invalid character in string");
                            }
                        }
                        // Eight 5-bit values make five bytes. working collects bits shifted into
                        // position, and each completed byte is emitted through outputNext, whose
                        // byte cast drops the higher bits left over from earlier shifts. For
                        // example, case 1 adds the top 3 bits of the second character to the 5
                        // from the first, then keeps its low 2 bits in positions 7-6.
                        switch (i)
                        {
                            case 0:
                                working = offset << 3;
                                break;
                            case 1:
                                working |= offset >> 2;
                                outputNext(working);
                                working = offset << 6;
                                break;
                            case 2:
                                working |= offset << 1;
                                break;
                            case 3:
                                working |= offset >> 4;
                                outputNext(working);
                                working = offset << 4;
                                break;
                            case 4:
                                working |= offset >> 1;
                                outputNext(working);
                                working = offset << 7;
                                break;
                            case 5:
                                working |= offset << 2;
                                break;
                            case 6:
                                working |= offset >> 3;
                                outputNext(working);
                                working = offset << 5;
                                break;
                            case 7:
                                working |= offset;
                                outputNext(working);
                                break;
                        }
                    }
                } while (outputoffset < outputlen);
                return output;
            }

            /// <summary>
            /// Null or empty input gives an empty string; otherwise every 5-byte block becomes 8
            /// characters, and a short last block is zero-filled first.
            /// </summary>
            public static string ToBase32(byte[] bytes)
            {
                if (bytes == null || bytes.Length == 0)
                {
                    return string.Empty;
                }
                var output = new StringBuilder();
                var base32chars = getBase32Chars();
                var block = new byte[base32blocksize];
                int blockOffset = 0;
                do
                {
                    // Clearing is required because a short final block would otherwise keep bytes
                    // left from the previous block.
                    ByteArrayUtility.FillWithZeroes(block);
                    Array.Copy(bytes, blockOffset, block, 0, Math.Min(bytes.Length - blockOffset, base32blocksize));
                    int lookup;
                    // Each line pulls the next 5 bits across byte boundaries and masks with 31 to
                    // index the alphabet.
                    lookup = block[0] >> 3 & 31; output.Append(base32chars[lookup]);
                    lookup = (block[0] << 2 | block[1] >> 6) & 31; output.Append(base32chars[lookup]);
                    lookup = (block[1] >> 1) & 31; output.Append(base32chars[lookup]);
                    lookup = (block[1] << 4 | block[2] >> 4) & 31; output.Append(base32chars[lookup]);
                    lookup = (block[2] << 1 | block[3] >> 7) & 31; output.Append(base32chars[lookup]);
                    lookup = (block[3] >> 2) & 31; output.Append(base32chars[lookup]);
                    lookup = (block[3] << 3 | block[4] >> 5) & 31; output.Append(base32chars[lookup]);
                    lookup = block[4] & 31; output.Append(base32chars[lookup]);
                    blockOffset += base32blocksize;
                } while (blockOffset < bytes.Length);
                int padcount = 0;
                // The last block's leftover byte count decides how many trailing characters carry
                // only filler: 1 byte keeps 2 characters and gets 6 '=', 2 keeps 4 and gets 4, 3
                // keeps 5 and gets 3, 4 keeps 7 and gets 1. For example, {0xFF} encodes as
                // "74======".
                switch (bytes.Length % base32blocksize)
                {
                    case 1:
                        padcount = 6;
                        break;
                    case 2:
                        padcount = 4;
                        break;
                    case 3:
                        padcount = 3;
                        break;
                    case 4:
                        padcount = 1;
                        break;
                }
                if (padcount > 0)
                {
                    output.Remove(output.Length - padcount, padcount);
                    output.Append(base32padchar, padcount);
                }
                return output.ToString();
            }
        }

    }
}
