/*
 * Decodes an incoming lump stream. Read pulls 48 kB chunks from the wrapped stream into a raw
 * buffer. processBuffer cuts off each complete lump and passes it to decodeLump, which checks the
 * header, inflates or copies the body and parses any key=value parameters. Decoded bytes are fed
 * to SHA1 and queued in a processed buffer, from which Read hands out the requested count. A
 * data-less lump carrying a SHA1 parameter supplies the expected hash, and Finish then compares
 * the byte count with the X-siLock-FileSize header and the computed hash with the received one
 * before closing the source.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Net;
using System.Text;
using System.Security.Cryptography;
using ICSharpCode.SharpZipLib.Zip.Compression;

namespace ValvoVex.DMZ.API
{
	/// <summary>
	/// This is a special stream for inbound transport of
	/// data in a "Lump Stream".
	/// </summary>
	/// <remarks>
	/// From the client's perspective the lump stream has
	/// read-only (no write) capabilities and does not supply
	/// forward or backward seeking. To the server this stream
	/// has write-only capabilities.
	///
	/// Lump streams include SHA1 hashing for integrity checks, and
	/// deflate compression on a lump-wide basis (as opposed to just
	/// a internal compression like that used easily with the zip library).
	/// </remarks>
	internal class LumpedInputStream : System.IO.Stream
	{
		private const string CLASSNAME = "LumpedInputStream";
		private const int CHUNKSIZE = 48 * 1024; //48kB

		private const string CRLF = "\r\n";

		private System.IO.Stream m_In;
		/// <summary>
		/// Bytes read from the source but not yet decoded; this can end part-way through a lump,
		/// and that part stays here until the rest arrives.
		/// </summary>
		private byte[] m_RawBuffer = new byte[0];
		/// <summary>
		/// Decoded data that Read has not yet returned; Finish requires it to be empty.
		/// </summary>
		private byte[] m_ProcessedBuffer = new byte[0];

		private SHA1Managed m_SHA1;

		private Inflater m_Zip;
		/// <summary>
		/// Expected hash, set only when a lump with no data but a SHA1 parameter is decoded, and
		/// compared as a string with the computed hex hash in Finish.
		/// </summary>
		private string m_HashValue = "";

		private WebHeaderCollection m_Headers;

		/// <summary>
		/// Counts bytes returned by Read plus bytes passed to Read_HashOnly, and is checked against
		/// the size header in Finish.
		/// </summary>
		private long m_TotalDataBytes;

		public LumpedInputStream( System.IO.Stream s, WebHeaderCollection headers )
		{
			m_In = s;
			m_Headers = headers;

			m_SHA1 = new SHA1Managed();
			m_Zip = new Inflater();

			Utils.DebugWrite( CLASSNAME, "Initialized" );
		}

		/// <summary>
		/// Keeps reading until at least count decoded bytes are queued or the source returns 0, so
		/// it returns fewer than count only at the end of the source. For count 1000, if the first
		/// chunk holds only half a lump, processBuffer yields nothing and the loop reads another
		/// chunk.
		/// </summary>
		public override int Read( byte[] buffer, int offset, int count )
		{
			int chunk = CHUNKSIZE;
			byte[] chunkbytes = new byte[chunk];

			int bytesread = 0;

			do
			{
				bytesread = m_In.Read( chunkbytes, 0, chunk );
				Utils.DebugWrite( "LumpedInputStream.Read", "Read {0} bytes from stream", bytesread );

				if ( bytesread > 0 )
				{
					m_RawBuffer = Utils.Array.Join(
							m_RawBuffer,
							0,
							m_RawBuffer.Length,
							chunkbytes,
							0,
							bytesread
							);

					processBuffer();
				}
			} while ( m_ProcessedBuffer.Length < count && bytesread > 0 );

			if ( m_ProcessedBuffer.Length >= count )
			{
				Array.Copy(
						m_ProcessedBuffer,
						0,
						buffer,
						offset,
						count
						);

				bytesread = count;

				// Drops the bytes just copied so the remainder is returned by the next call.
				m_ProcessedBuffer = Utils.Array.Shift( m_ProcessedBuffer, count );
			}
			else
			{
				Array.Copy(
						m_ProcessedBuffer,
						0,
						buffer,
						offset,
						m_ProcessedBuffer.Length
						);

				bytesread = m_ProcessedBuffer.Length;

				m_ProcessedBuffer = new byte[0];
			}

			// Counts decoded bytes, not the framed lump bytes read from the source.
			m_TotalDataBytes += bytesread;

			return bytesread;
		}

		public int Read( byte[] buffer )
		{
			return this.Read( buffer, 0, buffer.Length );
		}

		/// <summary>
		/// Adds bytes to the running hash and the byte count without reading from the source. SHA1
		/// depends on order, so these bytes must be fed at the same point in the sequence where the
		/// sender hashed them.
		/// </summary>
		public void Read_HashOnly( byte[] buffer, int offset, int count )
		{
			Utils.DebugWrite( "LumpedInputStream.Read_HashOnly", "Writing {0} bytes to hash only", count );
			m_SHA1.TransformBlock( buffer, offset, count, buffer, offset );

			m_TotalDataBytes += count;
		}

		public void Read_HashOnly( byte[] buffer )
		{
			this.Read_HashOnly( buffer, 0, buffer.Length );
		}

		/// <summary>
		/// Forcibly process any remaining bytes in the buffer,
		/// disregarding the lump length threshold.
		/// </summary>
		public override void Flush()
		{
			processBuffer();
		}

		/// <summary>
		/// Expects Read to have been called until it returned 0, because the expected hash arrives
		/// only in the trailing lump and any queued unread data makes this method throw.
		/// </summary>
		public void Finish()
		{
			try
			{
				if ( m_ProcessedBuffer.Length != 0 )
				{
					throw new Exception( "Finish called before all bytes have been read." );
				}

				// The -1 passed as the fallback can never equal the non-negative byte total.
				long rcvd_size = Utils.Web.getHeader( m_Headers, "X-siLock-FileSize", -1L );
				Utils.DebugWrite( "LumpedInputStream.Finish", "Received size value '" + rcvd_size.ToString() + "'" );
				Utils.DebugWrite( "LumpedInputStream.Finish", "Calculated size value '" + m_TotalDataBytes.ToString() + "'" );

				if ( m_TotalDataBytes != rcvd_size )
				{
					throw new Exception( string.Format( "Reported file size ({0}) does not match received file size ({1}).", rcvd_size, m_TotalDataBytes ) );
				}

				// Closes the hash with an empty final block so that m_SHA1.Hash can be read; every
				// data byte already went through TransformBlock.
				m_SHA1.TransformFinalBlock(
						new byte[0],
						0,
						0
						);

				string hash = Utils.Array.ByteArray2HexString( m_SHA1.Hash );

				Utils.DebugWrite( "LumpedInputStream.Finish", "Received hash value '{0}'", m_HashValue );
				Utils.DebugWrite( "LumpedInputStream.Finish", "Calculated hash value '{0}'", hash );

				if ( hash != m_HashValue )
				{
					throw new Exception( "Reported hash does not match received file hash." );
				}
			}
			finally
			{
				// The source is closed whether the checks pass or throw.
				m_In.Close();
			}
		}

		public override void Write( byte[] buffer, int offset, int count )
		{
			throw new NotSupportedException( "LumpedInputStream does not support writing." );
		}

		public override long Seek( long offset, SeekOrigin origin )
		{
			throw new NotSupportedException( "LumpedInputStream does not support seeking." );
		}

		public override void SetLength( long value )
		{
			throw new NotSupportedException( "LumpedInputStream does not support seeking." );
		}

		public override bool CanRead
		{
			get { return true; }
		}

		public override bool CanSeek
		{
			get { return false; }
		}

		public override bool CanWrite
		{
			get { return false; }
		}

		public override long Length
		{
			get { throw new NotSupportedException( "LumpedInputStream does not support seeking." ); }
		}

		public override long Position
		{
			get { throw new NotSupportedException( "LumpedInputStream does not support seeking." ); }
			set { throw new NotSupportedException( "LumpedInputStream does not support seeking." ); }
		}

		/// <summary>
		/// Decodes every complete lump at the front of m_RawBuffer and leaves any trailing partial
		/// lump for a later call. Six bytes are needed to see the two key bytes and the length
		/// field at offset 2.
		/// </summary>
		private void processBuffer()
		{
			while ( m_RawBuffer.Length >= 6 )
			{
				if ( m_RawBuffer[0] != 0x28 || m_RawBuffer[1] != 0xBE )
				{
					throw new Exception( "Invalid lump: lump did not start with correct key" );
				}

				// This is the total lump length, header included. For example, with 10 bytes
				// buffered and a total of 100, the loop returns and waits for more data.
				int totalbytes = Utils.Number.LittleEndianByteArray2Int( m_RawBuffer, 2 );
				Utils.DebugWrite( "LumpedInputStream.processBuffer", "Lump reports {0} total bytes", totalbytes );

				// A lump holds at least the 15 byte leader and the closing 0x03 marker byte.
				if ( totalbytes < 16 )
				{
					throw new Exception( string.Format( "Invalid lump: total number of bytes in lump header ({0}) is too small.", totalbytes ) );
				}

				if ( m_RawBuffer.Length < totalbytes )
				{
					// Not enough data to decode this lump, so we'll have to wait for more.
					Utils.DebugWrite( "LumpedInputStream.processBuffer", "Insufficient data to decode lump, waiting for more data...." );
					return;
				}

				byte[] lump = new byte[totalbytes];
				lump = Utils.Array.Slice( m_RawBuffer, 0, totalbytes );
				m_RawBuffer = Utils.Array.Shift( m_RawBuffer, totalbytes );

				Dictionary<string, string> parms = new Dictionary<string, string>();

				byte[] lumpdata = decodeLump( lump, parms );

				// Data is hashed in arrival order; an empty lump without a SHA1 parameter is
				// discarded.
				if ( lumpdata.Length != 0 )
				{
					m_SHA1.TransformBlock( lumpdata, 0, lumpdata.Length, lumpdata, 0 );

					m_ProcessedBuffer = Utils.Array.Join( m_ProcessedBuffer, lumpdata );
				}
				else if ( parms.ContainsKey( "SHA1" ) )
				{
					// A lump without data may carry the SHA1 hash,
					// which is checked at the end.
					m_HashValue = parms["SHA1"];
					Utils.DebugWrite( "LumpedInputStream.processBuffer", "Found SHA1 parameter: " + m_HashValue );
				}
			}
		}

		/// <summary>
		/// As checked below, a lump holds the key bytes 0x28 0xBE, then little-endian lengths at
		/// offsets 2 (whole lump), 6 (body) and 10 (decoded data), a compression flag at 0x0E,
		/// optional ASCII parameters from offset 15, a 0x03 marker and the body. It returns the
		/// decoded data and fills parms.
		/// </summary>
		private byte[] decodeLump( byte[] lump, Dictionary<string, string> parms )
		{
			byte[] head = null;
			byte[] body = null;
			byte[] data = null;
			byte[] chunk = null;

			parms.Clear();

			Utils.DebugWrite( "LumpedInputStream.decodeLump", "Decoding {0} byte lump", lump.Length );
			int headlength = 0;

			// Finds the first 0x03 at or after offset 15, and its index becomes the header length.
			// A lump without parameters therefore has headlength 15, and its body starts at 16.
			for ( int i = 15 ; i < lump.Length ; i++ )
			{
				if ( lump[i] == 0x03 )
				{
					headlength = i;
					break;
				}
			}

			Utils.DebugWrite( "LumpedInputStream.decodeLump", "Header length is {0} bytes", headlength );

			head = new byte[headlength];
			body = new byte[lump.Length - (headlength + 1)];

			head = Utils.Array.Slice( lump, 0, headlength );
			body = Utils.Array.Slice( lump, headlength + 1 );

			// validate leader at the offset in the byte array that it should be in,
			// and validate that we have the right number of bytes by comparing
			// the length value against the number of bytes we have.

			if ( head[0] != 0x28 || head[1] != 0xBE )
			{
				throw new Exception( "Invalid lump: lump did not start with correct key" );
			}

			int total_bytes = Utils.Number.LittleEndianByteArray2Int( head, 2 );

			// Repeats the length check from processBuffer against the exact slice size.
			if ( total_bytes != lump.Length )
			{
				throw new Exception( string.Format( "Invalid lump: total number of bytes ({0}) does not match value in lump header ({1}).", lump.Length, total_bytes ) );
			}

			int num_of_bytes = Utils.Number.LittleEndianByteArray2Int( head, 6 );

			if ( num_of_bytes != body.Length )
			{
				throw new Exception( string.Format( "Invalid lump: number of data bytes ({0}) does not match value in lump header ({1}).", body.Length, num_of_bytes ) );
			}

			// read compression setting
			switch ( head[0x0E] )
			{
				case 0:
				{
					// deflate not used
					data = new byte[body.Length];
					body.CopyTo( data, 0 );
					Utils.DebugWrite( "LumpedInputStream.decodeLump", "Found {0} data bytes", body.Length );
					break;
				}
				// Reset starts a fresh inflate for each lump, since every body is its own deflate
				// stream. One Inflate call into a 65536-byte buffer means a lump that decodes to
				// more than that fails the length check below.
				case 1:
				{
					// deflate
					m_Zip.Reset();
					m_Zip.SetInput( body );

					chunk = new byte[65536];

					int chunk_bytes = m_Zip.Inflate( chunk );
					Utils.DebugWrite( "LumpedInputStream.decodeLump", "Decompressed {0} bytes in body to {1} data bytes", body.Length, chunk_bytes );
					data = Utils.Array.Slice( chunk, 0, chunk_bytes );
					chunk = null;
					break;
				}
				default:
				{
					throw new Exception( "Invalid lump: invalid compression value." );
				}
			}

			// This check applies in both modes, so an uncompressed body must match it too.
			int num_of_data = Utils.Number.LittleEndianByteArray2Int( head, 10 );

			if ( num_of_data != data.Length )
			{
				throw new Exception( string.Format( "Invalid lump: number of uncompressed data bytes ({0}) does not match value in lump header ({1}).", data.Length, num_of_data ) );
			}

			// if we have more info after the leader, read in
			// the parameters stored there.
			if ( headlength > 15 )
			{
				chunk = new byte[headlength - 15];
				chunk = Utils.Array.Slice( head, 15 );

				// Pieces are split on ';', and empty pieces such as the one after a trailing ';'
				// are skipped. Each piece splits on its first '=', so values may contain '='. For
				// "SHA1=x;", parms gets SHA1 -> x. A piece without '=' throws, and a repeated key
				// makes Dictionary.Add throw.
				string[] parmlist = Encoding.ASCII.GetString( chunk ).Split( ";".ToCharArray() );

				string[] parm = null;

				foreach ( string parmstring in parmlist )
				{
					if ( parmstring != "" )
					{
						parm = parmstring.Split( "=".ToCharArray(), 2 );

						if ( parm.Length == 2 )
						{
							Utils.DebugWrite( "LumpedInputStream.decodeLump", "Found parameter: " + parm[0] + "=" + parm[1] );
							parms.Add( parm[0], parm[1] );
						}
						else
						{
							throw new Exception( "Invalid lump: invalid parameter string" );
						}
					}
				}
			}

			return data;
		}
	}
}
