using System;
using System.Xml;
using System.Text;
using System.Text.RegularExpressions;
using System.Net;
using System.IO;
using ICSharpCode.SharpZipLib.Zip.Compression.Streams;
using System.Collections.Generic;
using System.Globalization;

namespace ValvoVex.DMZ.API
{
	#region common utilities
	////////////////////////////////////////////////////////////////
	/// 
	/// common utils
	/// 
	////////////////////////////////////////////////////////////////
	internal static class Utils
	{
		public static void DebugWrite(string functionName, string messagefmt, params object[] messageargs)
		{
		}

		#region array utils
		internal static class Array
		{
			//
			public static T[] Join<T>(T[] input1, int offset1, int count1, T[] input2, int offset2, int count2)
			{
				// validate our inputs
				if (offset1 > input1.Length || offset2 > input2.Length)
				{
					throw new ArgumentException("Offset exceeds input array length");
				}
				if (offset1 + count1 > input1.Length || offset2 + count2 > input2.Length)
				{
					throw new ArgumentException("Item range exceeds input array range");
				}

				// create a new array of the correct length
				T[] output = new T[count1 + count2];

				System.Array.Copy(input1, offset1, output, 0, count1);
				System.Array.Copy(input2, offset2, output, count1, count2);

				return output;
			}

			//
			public static T[] Join<T>(T[] input1, T[] input2)
			{
				return Join<T>(input1, 0, input1.Length, input2, 0, input2.Length);
			}

			//
			public static T[] Slice<T>(T[] input, int offset, int count)
			{
				// validate our inputs
				if (offset > input.Length)
				{
					throw new ArgumentException("Offset exceeds input array length");
				}
				if (offset + count > input.Length)
				{
					throw new ArgumentException("Slice range exceeds input array range");
				}

				// Optimization:
				// when a complete array is being sliced, just returns the origin array
				if (offset.Equals(0) && count.Equals(input.Length))
				{ return input; }

				// create a new array of the correct length
				T[] slicedArray = new T[count];
				System.Array.Copy(input, offset, slicedArray, 0, count);
				return slicedArray;
			}
			public static T[] Slice<T>(T[] input, int offset)
			{
				return Slice<T>(input, offset, input.Length - offset);
			}

			//
			public static T[] Shift<T>(T[] input, int shiftcount)
			{
				// Shifting by the full length or more gives an empty array, whereas Slice would
				// throw for an offset past the end.
				if (shiftcount >= input.Length)
				{
					return new T[0];
				}
				return Slice<T>(input, shiftcount);
			}

			// Prepared byte array to hex in String format
			public static string ByteArray2HexString(byte[] input, int offset, int length)
			{
				StringBuilder sb = new StringBuilder();
				for (int stop = offset + length, current = offset; current < stop; current++)
				{
					// Each byte is padded to two hex digits, so 0x0A gives "0a" rather than "a".
					// The output is lowercased.
					sb.Append((input[current]).ToString("X").PadLeft(2, '0'));
				}
				return sb.ToString().ToLower();
			}
			public static string ByteArray2HexString(byte[] input)
			{
				return ByteArray2HexString(input, 0, input.Length);
			}

			// For converting Hex string to binary byte[]
			public static byte[] HexString2ByteArray(string str)
			{
				// Spaces are removed so text like "0a 1b" parses. Any other separator, or an odd
				// length, makes Parse or Substring throw.
				if (str.Contains(" "))
				{
					str = str.Replace(" ", String.Empty);
				}
				using (MemoryStream mstr = new MemoryStream())
				{
					for (int i = 0; i < str.Length; i += 2)
					{
						mstr.WriteByte(Byte.Parse(str.Substring(i, 2), NumberStyles.HexNumber));
					}
					return mstr.ToArray();
				}
			}
		}
		#endregion


		#region number utils
		internal static class Number
		{
			#region CTRC related
			// This can be used to help prepare CTRC calculations
			public static byte[] Int2LittleEndianByteArray(int val)
			{
				byte[] binaryval = new byte[4];

				int byteVal = 0;
				for (int index = 0; index < 4; index++)
				{
					// This takes the lowest byte first, giving little-endian order. For example
					// 0x01020304 becomes {04,03,02,01}. Negative values fill with sign bits, which
					// are masked off.
					byteVal = val & 0xFF;
					binaryval[index] = (byte)byteVal;
					val >>= 8;
				}
				return binaryval;
			}

			// This can be used to help prepare CTRC calculations
			public static int LittleEndianByteArray2Int(byte[] input, int offset)
			{
				int result = 0;
				uint val = 0;
				for (int a = 0; a < 4; a++)
				{
					val = (uint)input[offset + a]; // convert to unsigned
					// Each byte is treated as unsigned and weighted by 256^a, so {0x01,0x02,0,0}
					// gives 0x0201 = 513. A top byte of 0x80 or more sets the sign bit, giving a
					// negative value.
					result = result + unchecked((int)(val << (8 * a)));
				}
				return result;
			}
			public static int LittleEndianByteArray2Int(byte[] val)
			{
				return LittleEndianByteArray2Int(val, 0);
			}
			#endregion

			#region for compression ratio
			// Compression Ratio: (No-Nc)/No
			public static double CompressionRatio(Int64 CompressedSize, Int64 OriginalSize)
			{
				double max = CompressedSize; // Nc
				double min = OriginalSize; // No

				// The ratio is (original - compressed) / original. For example 100 bytes
				// compressed to 25 gives 0.75. An original size of 0 yields NaN or infinity rather
				// than an exception.
				return (((min - max) / min)); //Double Division
			}
			#endregion
		}
		#endregion

		/*
		* text/string utils
		*/
		#region text utils
		internal static class Text
		{
			// Used for Mime/Base64 encoding/decoding
			private static List<char> MIMESPECIALCHARS;
			private static Regex MIMEENCODEDPATTERN;
			private static Encoding MIMEENCODING;

			// One time set up of the langauge specific special characters
			static Text()
			{
				MIMEENCODING = Encoding.UTF8;
				MIMESPECIALCHARS = new List<char>(new char[] { '=', '?', '_' });
				MIMEENCODEDPATTERN = new Regex(@"=\?utf-8\?q\?(?<enc>[^\?]*)\?=", RegexOptions.IgnoreCase);
			}

			// For string concatenation
			public static void DelimitAppend(StringBuilder OrigString, string NewString, string Delimiter)
			{
				if (OrigString.Length > 0)
				{
					OrigString.Append(Delimiter);
				}
				OrigString.Append(NewString);
			}

			// Is this character one of the limited set special characters we need to Mime Encode/Decode?
			private static bool shouldMimeEncodeChar(char c)
			{
				// Spaces alone do not trigger encoding, and any char above 127 does. '_' is listed
				// because inside an encoded word it stands for a space.
				return (MIMESPECIALCHARS.Contains(c)) || (c > 127);
			}

			public static string MimeEncodeString(string input)
			{
				StringBuilder output = new StringBuilder();
				bool needsEncoding = false;

				char[] chars = input.ToCharArray();
				for (int i = 0; i < chars.Length; i++)
				{
					char c = chars[i];

					if (needsEncoding)
					{
						if (c.Equals(' '))
						{
							output.Append('_');
						}
						else if (shouldMimeEncodeChar(c))
						{
							// A char outside ASCII becomes several UTF-8 bytes, each written as
							// its own =XX. For example 'é' gives "=C3=A9". A surrogate pair is
							// encoded together as one character.
							int n = (char.IsHighSurrogate(c) && i + 1 < chars.Length && char.IsLowSurrogate(chars[i + 1])) ? 2 : 1;
							byte[] bytes = MIMEENCODING.GetBytes(chars, i, n);
							i += n - 1;
							foreach (var b in bytes)
							{
								output.Append("=" + ((b).ToString("X").PadLeft(2, '0')));
							}
						}
						else
						{
							output.Append(c);
						}
					}
					else
					{
						if (shouldMimeEncodeChar(c))
						{
							needsEncoding = true;
							// Setting i to -1 makes the loop restart at index 0 after the
							// increment, so characters already skipped before the first special
							// one are written out too. For example "a=b" restarts and becomes
							// "=?UTF-8?Q?a=3Db?=".
							i = -1;	// reset the loop an use the Encoded behavior
						}
						continue;
					}
				}
				if (!needsEncoding)
				{
					return input;
				}
				else
				{
					// This is only reached when at least one char needed encoding. Otherwise the
					// input is returned unchanged and has no "=?UTF-8?Q?" wrapper.
					return string.Format("=?UTF-8?Q?{0}?=", new object[] { output.ToString() });
				}
			}

			public static string MimeDecodeString(string input)
			{
				// Only the first encoded word is decoded, and any text outside it is dropped.
				// Input with no match is returned as-is.
				var match = MIMEENCODEDPATTERN.Match(input);
				string output = string.Empty;
				if (match.Success)
				{
					try
					{
						char[] chars = match.Result("${enc}").ToCharArray();
						StringBuilder sb = new StringBuilder();
						bool inHexMode = false;
						string hexValue = string.Empty;
						for (int i = 0; i < chars.Length; i++)
						{
							char c = chars[i];
							// An '=' consumes the next two chars as hex digits. Consecutive =XX
							// groups are gathered in hexValue and decoded together, so a
							// multi-byte UTF-8 character is rebuilt whole.
							if (c.Equals('='))
							{
								inHexMode = true;
								// If '=' is too close to the end, the index runs past the array.
								// The catch below then returns the raw input.
								i++;
								hexValue += chars[i];
								i++;
								hexValue += chars[i];
							}
							else
							{
								if (inHexMode)
								{
									// The gathered hex is flushed before the current plain char is
									// appended, which keeps the decoded bytes in their original
									// order.
									sb.Append((MIMEENCODING.GetString(Utils.Array.HexString2ByteArray(hexValue))));
									inHexMode = false;
									hexValue = string.Empty;
								}

								if (c.Equals('_'))
								{
									sb.Append(' ');
								}
								else
								{
									sb.Append(c);
								}
							}
						}
						// This flushes hex that runs to the end of the encoded text, where no
						// later plain char triggers the flush.
						if (inHexMode)
						{
							sb.Append((MIMEENCODING.GetString(Utils.Array.HexString2ByteArray(hexValue))));
						}
						output += sb.ToString();
					}
					catch (Exception)
					{
						output = input;
					}
				}
				else
				{
					return input;
				}

				return output;
			}
		}
		#endregion

		#region xml utils
		internal static class XML
		{
			public static String getNodeValue(XmlElement element)
			{
				if (element != null)
				{
					return element.InnerText;
				}
				// A missing node reads as an empty string, so absent and empty elements cannot be
				// told apart.
				return String.Empty;
			}

			public static XmlElement getChildNode(XmlElement element, String nodeName)
			{
				if (element == null)
				{
					throw new ArgumentException("Null element");
				}
				if (String.IsNullOrEmpty(nodeName))
				{
					throw new ArgumentException("Empty node name");
				}

				if (element.HasChildNodes)
				{
					foreach (XmlNode node in element.ChildNodes)
					{
						// Names are compared case-insensitively including any prefix, and only
						// direct children are searched. The first match wins.
						if (node.NodeType.Equals(XmlNodeType.Element) && (node.Name.ToLower().Equals(nodeName.ToLower())))
						{
							return ((XmlElement)node);
						}
					}
				}
				return null;
			}

			public static String getChildNodeValue(XmlElement element, String nodeName)
			{
				// We don't care about namespaces, so just send one string
				return getNodeValue(getChildNode(element, nodeName));
			}

			public static string escapeXMLChars(String str)
			{
				// '&' is replaced first so the entities added for '<' and '>' are not escaped
				// again. Quotes are left alone, so the result suits element text but not attribute
				// values.
				if (!String.IsNullOrEmpty(str))
				{
					str = str.Replace("&", "&amp;");
					str = str.Replace("<", "&lt;");
					str = str.Replace(">", "&gt;");
				}
				return str;
			}

			public static void appendXMLRaw(StringBuilder strbld, String nodeName, String val)
			{
				if (strbld == null)
				{
					throw new ArgumentException("Null string builder");
				}
				if (String.IsNullOrEmpty(nodeName))
				{
					throw new ArgumentException("Empty node name");
				}

				if (!String.IsNullOrEmpty(val))
				{
					strbld.Append(String.Concat(new object[] { "<", nodeName, ">", val, "</", nodeName, ">" }));
				}
				else
				{
					// Null and empty values both produce a self-closing element.
					strbld.Append("<" + nodeName + "/>");
				}
			}
			public static void appendXML(StringBuilder strbld, String nodeName, String val)
			{
				appendXMLRaw(strbld, nodeName, escapeXMLChars(val));
			}

			public static void startXML(StringBuilder strbld, String nodeName)
			{
				if (strbld == null)
				{
					throw new ArgumentException("Null string builder");
				}
				if (String.IsNullOrEmpty(nodeName))
				{
					throw new ArgumentException("Empty node name");
				}
				strbld.Append("<" + nodeName + ">");
			}
			public static void endXML(StringBuilder strbld, String nodeName)
			{
				if (strbld == null)
				{
					throw new ArgumentException("Null string builder");
				}
				if (String.IsNullOrEmpty(nodeName))
				{
					throw new ArgumentException("Empty node name");
				}
				strbld.Append("</" + nodeName + ">");
			}

			public static String compressXmlToBase64(XmlDocument doc)
			{
				using (MemoryStream ms = new MemoryStream())
				{
					using (DeflaterOutputStream zip = new DeflaterOutputStream(ms))
					{
						doc.Save(zip);
					}
					// ToArray returns only the bytes written, and works after the stream is
					// closed. The deflater is disposed first so its final block reaches ms.
					return Convert.ToBase64String(ms.ToArray());
				}
			}
		}
		#endregion


		/*
		* WebServices Utilities
		*/
		#region web utilities
		internal static class Web
		{
			public static Dictionary<String, String> parseCookies(CookieCollection cookies)
			{
				Dictionary<String, String> ret = new Dictionary<string, String>();

				foreach (Cookie c in cookies)
				{
					// A duplicate cookie name makes Dictionary.Add throw.
					ret.Add(c.Name, c.Value);
				}
				return ret;
			}

			public static String getHeader(WebHeaderCollection headers, String headerName)
			{
				String headerKeyToMatch = headerName.ToLower();
				foreach (String key in headers.AllKeys)
				{
					// Header names are matched case-insensitively. Multiple values are each
					// MIME-decoded and joined with ';'.
					if (key.ToLower().Equals(headerKeyToMatch))
					{
						StringBuilder mimeDecodedValues = new StringBuilder();
						foreach (String headerValue in headers.GetValues(key))
						{
							Utils.Text.DelimitAppend(mimeDecodedValues, Utils.Text.MimeDecodeString(headerValue), ";");
						}
						return mimeDecodedValues.ToString();
					}
				}
				return null;
			}
			public static long getHeader(WebHeaderCollection headers, String headerName, long defaultValue)
			{
				String val = getHeader(headers, headerName);
				long ret = defaultValue;
				try
				{
					// A missing header (null) or a non-numeric value falls back to defaultValue.
					ret = long.Parse(val);
				}
				catch (Exception)
				{
					/* ignored */
				}
				return ret;
			}
		}
		#endregion





		/*
		* Windows Path utilities
		*/
		#region ValvoVex and Windows path functions
		/// <summary>
		/// Client side string processing utilities
		/// </summary>
		/// <para type="description">
		/// ValvoVex folder path utilities collection.  
		/// </para>
		/// <example>
		/// <para type="description"><b>Examples: </b></para>
		/// <code>
		/// FOLDERWITHSLASHES:       /path/to/folder/
		/// FOLDERWITHSLASHESINLIST: /path/to/folder/file
		/// TOPLEVELFOLDER:          /folder/
		/// TOPLEVELFOLDERINLIST:    /folder/file1.txt
		/// TEST_NO_FILENAME_1:      /no_filepath_no_filename1/
		/// TEST_NO_FILENAME_2:      /file
		/// TEST_NO_FILENAME_3:      /
		/// NOFOLDER:                file1.txt
		/// EMPTYSTRING:             <for empty string input>
		/// </code>  
		/// </example>
		internal static class Path
		{
			/// <summary>
			/// <para type="description">
			/// This method normalizes a ValvoVex file path so that it uses forward "/" slashes, and has no double "//" slashes
			/// </para>
			/// </summary>
			/// <returns>Return a string</returns>
			public static string NormalizeValvoVexPath(string Path)
			{
				string normalized = Path;

				// translate Windows Path name to ValvoVex Path Name 
				char translateto = '/';
				char translatefrom = '\\';  // Windows folder path separator
				normalized = normalized.Replace(translatefrom, translateto);

				// Remove any double slashes in our path to a ValvoVex file
				while (normalized.IndexOf("//") >= 0)
				{
					normalized = normalized.Replace("//", "/");
				}

				return normalized;
			}


			/// <summary>
			/// Get only the "path" portion of a path and file name string. 
			/// This assumes that the file name has its path appended to it. 
			/// Appends a '/' to the end of path to form a ValvoVex folder path. For example this will translate
			/// "/path/filename.txt" into: 
			/// 
			/// "/path/"
			/// 
			/// </summary>
			/// <returns>Folder ValvoVex Path to the file's folder</returns>
			public static string ExtractValvoVexFolderPath(string ValvoVexPath)
			{
				// Does our path contain a slash?
				if (ValvoVexPath.IndexOf("/") >= 0)
				{
					// Determine the right-most slash
					int lastslash = ValvoVexPath.LastIndexOf("/");

					// For Windows, a folder path should end in a trailing slash, so if this is a filename
					// with a path, then make sure to include our path slash when we split the filename and folds

					// the extracted folder path must end in a trailing slash
					return ValvoVexPath.Substring(0, lastslash + 1);
				}
				else
				{
					// Folder is assumed to be the server root.  In ValvoVex this is typically a 
					// slash "/" character, so we default to empty string "" to indicate root for Windows
					return string.Empty;
				}
			}

			/// <summary>
			/// Get only the "filename.txt" portion of a /path/filename.txt and normalize it for ValvoVex
			/// </summary>
			/// <returns>ValvoVex Path and Filename to a file</returns>
			public static string ExtractValvoVexFileName(string ValvoVexPath)
			{
				if (ValvoVexPath.IndexOf("/") >= 0)
				{
					// A path ending in '/' names a folder and yields an empty file name.
					if (!(ValvoVexPath.EndsWith("/")))
					{
						// Determine the right-most slash
						int lastslash = ValvoVexPath.LastIndexOf("/");

						// Extract everything to the right of our slash.   This assume that
						// the / char is the path delimiter
						return ValvoVexPath.Substring(lastslash + 1);
					}
					else
					{
						// This is a path to a folder, so there is no filename to extract
						return string.Empty;
					}
				}
				else
				{
					// Assume that we're asking for a file name, with no folder path. E.g. 
					// "filename.txt", which would have no relative path.  In this case we have nothing to 
					// extract so we return the original path
					return ValvoVexPath;
				}
			}
		}
		#endregion
	}
	#endregion
}
