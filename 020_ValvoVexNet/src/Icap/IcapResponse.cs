using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;

namespace ValvoVex.Net.Icap
{
    /// <summary>
    /// Parses one ICAP response from a stream: status line, ICAP headers, then each encapsulated
    /// section in the order the Encapsulated header lists it; all parsing runs in the constructor
    /// and throws ApplicationException on malformed or truncated input.
    /// </summary>
    public class IcapResponse
    {
        // Flags to simplify interpretation and parsing of response
        public int StatusCode { get; private set; }
        public string StatusDescription { get; private set; }
        public bool HasEncapsulatedRequest { get; private set; }
        public bool HasEncapsulatedResponse { get; private set; }
        public string EncapsulatedRequestLine { get; private set; }
        public int EncapsulatedResponseStatusCode { get; private set; }
        public string EncapsulatedResponseStatusDescription { get; private set; }

        // Encapsulated headers
        public WebHeaderCollection Headers { get; } = new WebHeaderCollection();
        public WebHeaderCollection EncapsulatedRequestHeaders { get; } = new WebHeaderCollection();
        public WebHeaderCollection EncapsulatedResponseHeaders { get; } = new WebHeaderCollection();
        public EncapsulatedBodyTypes EncapsulatedBodyType { get; private set; }
        /// <summary>
        /// Stays an empty array, never null, when the response carries no encapsulated body.
        /// </summary>
        public byte[] EncapsulatedBody { get; private set; } = new byte[0];

        public enum EncapsulatedBodyTypes
        {
            None,
            Request,
            Response,
            Options
        }

        // For parsing the line-based stuff (also private data buffer allowing us to push bytes back onto the queue)
        private static readonly byte[] NEWLINE_BYTES = IcapClient.NetworkEncoding.GetBytes("\r\n");
        /// <summary>
        /// Bytes are pulled from here in 1024-byte reads and appended to the response buffer; the
        /// buffer's position marks how far parsing has consumed.
        /// </summary>
        private readonly Stream _inputStream;
        private readonly MemoryStream _responseBuffer;

        /// <summary>Instantiate this object to parse an ICAP response</summary>
        /// <param name="inputStream">Input stream that will have the entire response</param>
        internal IcapResponse(Stream inputStream)
        {
            if (!inputStream.CanRead)
            {
                throw new ArgumentException("Input stream is not readable.");
            }
            _inputStream = inputStream;
            _responseBuffer = new MemoryStream();

            // Prefetch the first set of bytes, then parse the response
            ReadMoreData();
            // Parsing happens eagerly, so a truncated or malformed response fails at construction
            // rather than on property access.
            ParseResponse();
        }

        /// <summary>Nice convenience constructor that simply wraps the byte array in a MemoryStream</summary>
        /// <param name="response">ICAP response data as a byte array</param>
        public IcapResponse(byte[] response) : this(new MemoryStream(response))
        { }

        public bool IsContinue => StatusCode == 100;

        public bool IsSuccess => StatusCode >= 200 && StatusCode <= 299;

        public bool IsNoContent => StatusCode == 204;

        // Try to read more bytes from the input stream and store them in our internal queue
        private bool ReadMoreData()
        {
            // The read position is saved and restored so appending new bytes at the end does not
            // skip unread ones.
            var position = _responseBuffer.Position;
            _responseBuffer.Seek(0, SeekOrigin.End);
            var data = new byte[1024];
            var bytesRead = _inputStream.Read(data, 0, data.Length);
            _responseBuffer.Write(data, 0, bytesRead);
            _responseBuffer.Position = position;
            // False only when the input stream reports end of data, which ends the retry loop in
            // GetResponseByte.
            return bytesRead > 0;
        }

        private byte GetResponseByte()
        {
            do
            {
                var next = _responseBuffer.ReadByte();
                // At the end of buffered data, continue falls through to the while condition,
                // which fetches more input and retries.
                if (next < 0) continue;
                return (byte)next;
            } while (ReadMoreData());
            throw new ApplicationException("Response ended prematurely.");
        }

        private byte[] GetResponseBytes(int count)
        {
            var bytes = new byte[count];
            for (var i = 0; i < count; i++)
            {
                bytes[i] = GetResponseByte();
            }
            return bytes;
        }

        // Copies the given number of response bytes to the destination in blocks, so memory grows only with data actually received
        private void CopyResponseBytes(Stream destination, int count)
        {
            const int blockSize = 4096;
            var remaining = count;
            while (remaining > 0)
            {
                var bytes = GetResponseBytes(Math.Min(remaining, blockSize));
                destination.Write(bytes, 0, bytes.Length);
                remaining -= bytes.Length;
            }
        }

        /// <summary>
        /// Assumes the buffer has the same length as NEWLINE_BYTES; each position is compared with
        /// the byte at the same index.
        /// </summary>
        private static bool IsNewline(byte[] buffer)
        {
            // Simply test if there are any items not matching the newline expectations
            return !buffer.Where((x, i) => x != NEWLINE_BYTES[i]).Any();
        }

        /// <summary>
        /// This will read more data as needed into the queue to detect and extract an ICAP-style line
        /// (as described with trailing CRLF sequence)
        /// </summary>
        /// <returns>A byte-array containing the extracted response line, not including the trailing CRLF</returns>
        private byte[] GetResponseLine()
        {
            var line = new MemoryStream();
            var buffer = new byte[NEWLINE_BYTES.Length];

            // Prime the buffer since we use some complex logic to decide when we've reached a newline
            for (var i = 0; i < buffer.Length; i++)
            {
                buffer[i] = GetResponseByte();
            }
            while (true)
            {
                if (IsNewline(buffer))
                    return line.ToArray();
                line.WriteByte(buffer[0]);

                // Shift buffer and get the next byte
                for (var i = 1; i < buffer.Length; i++)
                {
                    buffer[i-1] = buffer[i];
                }
                buffer[buffer.Length-1] = GetResponseByte();
            }
        }

        private void ParseResponse()
        {
            // First thing is the status line
            ParseStatusLine(out int status_code, out string status_description);
            StatusCode = status_code;
            StatusDescription = status_description;

            // Next are any normal ICAP response headers
            ParseHeaders(Headers);

            // Normally there are no encapsulated bits, so we're done now
            var encapsulatedHeader = Headers["Encapsulated"];
            // A missing or empty Encapsulated header means the response has no encapsulated
            // sections to read.
            if (string.IsNullOrEmpty(encapsulatedHeader)) return;

            // There's some encapsulated data!
            // Break it down into key=value pairs and deal with them.
            foreach (var entry in ParseEncapsulatedHeader(encapsulatedHeader))
            {
                // Offsets from the header are not used; sections are assumed to follow each other
                // directly in listed order. Unknown keys such as null-body are skipped without
                // reading.
                switch(entry.Key.ToLower())
                {
                    case "req-hdr":
                        HasEncapsulatedRequest = true;
                        EncapsulatedRequestLine = ParseRequestLine();
                        ParseHeaders(EncapsulatedRequestHeaders);
                        break;
                    case "res-hdr":
                        HasEncapsulatedResponse = true;
                        ParseStatusLine(out int status0, out string status0_desc);
                        EncapsulatedResponseStatusCode = status0;
                        EncapsulatedResponseStatusDescription = status0_desc;
                        ParseHeaders(EncapsulatedResponseHeaders);
                        break;
                    case "req-body":
                        EncapsulatedBodyType = EncapsulatedBodyTypes.Request;
                        ParseBody();
                        break;
                    case "res-body":
                        EncapsulatedBodyType = EncapsulatedBodyTypes.Response;
                        ParseBody();
                        break;
                    case "opt-body":
                        EncapsulatedBodyType = EncapsulatedBodyTypes.Options;
                        ParseBody();
                        break;
                }
            }
        }

        private void ParseStatusLine(out int statusCode, out string statusDescription)
        {
            var line = GetResponseLine();
            var line_str = IcapClient.NetworkEncoding.GetString(line);
            // The limit of 3 keeps spaces inside the description, so "ICAP/1.0 204 No Content"
            // gives the description "No Content".
            var words = line_str.Split(new[] { ' ' }, 3);   // No need to split more than 3 pieces
            if (words.Length < 3)
            {
                throw new ApplicationException($"Invalid response status: {line_str}");
            }
            var strStatusCode = words[1];
            if (!int.TryParse(strStatusCode, out statusCode))
            {
                throw new ApplicationException($"Invalid response status code: {strStatusCode}");
            }
            statusDescription = words[2];
        }

        private string ParseRequestLine()
        {
            var line = GetResponseLine();
            return IcapClient.NetworkEncoding.GetString(line);
        }

        private void ParseHeaders(WebHeaderCollection headerCollection)
        {
            //The next line is the very first header, unless we encounter a line that has a length of zero
            var headerBuffer = string.Empty;
            while (true)
            {
                var buffer = GetResponseLine();
                var header = IcapClient.NetworkEncoding.GetString(buffer);
                // The empty line that ends the header block is consumed here.
                if (string.IsNullOrEmpty(header)) break;
                // We handle multiline headers here - colon-less lines get merged with the next consecutive line on the
                // headers buffer AND we turn tabs into real spaces  (some things don't like tabbed headers - like WebHeader collections!)
                if (header.StartsWith(" ") || header.StartsWith("\t"))
                {
                    // Continuation lines are folded into the previous header joined by a tab, so
                    // one logical header is added once.
                    headerBuffer = $"{headerBuffer}\t{header.Trim()}";
                }
                else
                {
                    // The first call gets an empty buffer, which AddHeaderToCollection ignores.
                    AddHeaderToCollection(headerCollection, headerBuffer);
                    headerBuffer = header;
                }
            }
            // We're done reading raw headers, but if the lat header we processed was a multiline type, we need to add it now
            AddHeaderToCollection(headerCollection, headerBuffer);
        }

        private static void AddHeaderToCollection(WebHeaderCollection headerCollection, string header)
        {
            if (string.IsNullOrEmpty(header)) return;
            try
            {
                // WebHeaderCollection.Add throws on lines it rejects, such as ones without a
                // colon; those are dropped so one bad header does not fail the whole response.
                headerCollection.Add(header);
            }
            catch (Exception)
            {
                // Headers that can't be processed are skipped
            }
        }

        private static IEnumerable<KeyValuePair<string, int>> ParseEncapsulatedHeader(string headerValue)
        {
            // Format: "req-hdr=0, req-body=298"
            // We need to split those up into their 0, 298  int values
            var entries = new List<KeyValuePair<string, int>>();
            if (!string.IsNullOrEmpty(headerValue))
            {
                // Entries must be separated by comma plus space exactly; "a=0,b=5" becomes a
                // single entry and fails the integer parse.
                var keyvals = headerValue.Split(new[] { ", " }, StringSplitOptions.RemoveEmptyEntries);
                foreach (var keyval in keyvals)
                {
                    var parts = keyval.Split(new[] { '=' }, 2);
                    if (parts.Length < 2 || !int.TryParse(parts[1], out var offset))
                    {
                        throw new ApplicationException($"Invalid ICAP encapsulated header entry: {keyval}");
                    }
                    entries.Add(new KeyValuePair<string, int>(parts[0], offset));
                }
            }

            return entries;
        }

        private void ParseBody()
        {
            var data = new MemoryStream();
            // Reads chunks of the form size[;extension] CRLF data CRLF until a zero-size chunk;
            // extensions such as ieof are ignored.
            while (true)
            {
                // Get the line containing the Hexadecimal number of bytes to follow
                // Example:  "64;ieof"
                //   First component is the hex chunksize
                //   Second component is an optional extension, specifically defined as being "IEOF" for a preview or options response
                var buffer = GetResponseLine();
                var chunkPrefix = IcapClient.NetworkEncoding.GetString(buffer);
                if (string.IsNullOrEmpty(chunkPrefix))
                {
                    throw new ApplicationException("Invalid ICAP response: empty chunked data prefix");
                }
                var chunkPrefixParts = chunkPrefix.Split(new[] { ';' }, 2);
                const NumberStyles numberStyles = NumberStyles.HexNumber;
                var formatProvider = CultureInfo.CurrentCulture;
                // Hex is parsed without a 0x prefix, so "64" means 100 bytes. A negative result
                // also ends the loop below.
                if (!int.TryParse(chunkPrefixParts[0], numberStyles, formatProvider, out var chunkSize))
                {
                    throw new ApplicationException($"Invalid ICAP response: unable to parse chunked data prefix: {chunkPrefixParts[0]}");
                }
                // Check for common Zero-indicating-end-of-data marker
                if (chunkSize <= 0) break;

                // Next grab those bytes
                CopyResponseBytes(data, chunkSize);
                // Lastly, after the bytes, is a trailing CRLF --- which we need to eat since we're assuming data is right after
                GetResponseLine();
            }
            // At the end, we get a \r\n way back at the beginning of the line, so clear that out too
            GetResponseLine();
            // And finally, give the encapsulated body to whomever wants it
            EncapsulatedBody = data.ToArray();
        }
    }
}
