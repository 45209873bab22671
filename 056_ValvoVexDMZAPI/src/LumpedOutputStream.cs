using System;
using System.IO;
using System.Collections.Generic;
using System.Text;
using System.Security.Cryptography;
using ICSharpCode.SharpZipLib.Zip.Compression;

namespace ValvoVex.DMZ.API
{
	/// <summary>
	/// This is a special stream for outbound transport of
	/// data in a "Lump Stream".
	/// </summary>
	/// <remarks>
	/// From the client's perspective the lump stream has
	/// write-only (no read) capabilities and does not supply
	/// forward or backward seeking. To the server this stream
	/// has read-only capabilities.
	///
	/// Lump streams include SHA1 hashing for integrity checks, and
	/// deflate compression on a lump-wide basis (as opposed to just
	/// a internal compression like that used easily with the zip library).
	/// </remarks>
	internal class LumpedOutputStream : System.IO.Stream
	{
		private const string CLASSNAME = "LumpedOutputStream";
		private const int CHUNKSIZE = 48 * 1024; //48kB

		private System.IO.Stream m_Out;
		private byte[] m_Buffer = new byte[0];

		private SHA1Managed m_SHA1;

		private Deflater m_Zip;
		private bool m_UseCompression = true;

		public LumpedOutputStream( System.IO.Stream s )
		{
			m_Out = s;
			m_SHA1 = new SHA1Managed();
			m_Zip = new Deflater();

			Utils.DebugWrite( CLASSNAME, "Initialized" );
		}

		/// <summary>
		/// Data is buffered and emitted as soon as at least 48 KB is pending; smaller tails wait
		/// for Flush or Finish.
		/// </summary>
		public override void Write( byte[] buffer, int offset, int count )
		{
			Utils.DebugWrite( "LumpedOutputStream.Write", "Writing " + count.ToString() + " bytes to internal buffer" );

			m_Buffer = Utils.Array.Join(
					m_Buffer,
					0,
					m_Buffer.Length,
					buffer,
					offset,
					count
					);

			Utils.DebugWrite( "LumpedOutputStream.Write", "Internal buffer now " + m_Buffer.Length.ToString() + " bytes" );

			processBuffer();
		}

		public void Write( byte[] buffer )
		{
			this.Write( buffer, 0, buffer.Length );
		}

		/// <summary>
		/// Bytes passed here go into the hash but are never sent, so the receiver must hash the
		/// same bytes in the same order for the final SHA1 to match.
		/// </summary>
		public void Write_HashOnly( byte[] buffer, int offset, int count )
		{
			Utils.DebugWrite( "LumpedOutputStream.Write_HashOnly", "Writing " + count.ToString() + " bytes to hash only" );
			m_SHA1.TransformBlock( buffer, offset, count, buffer, offset );
		}

		public void Write_HashOnly( byte[] buffer )
		{
			this.Write_HashOnly( buffer, 0, buffer.Length );
		}

		/// <summary>
		/// Forcibly process any remaining bytes in the buffer,
		/// disregarding the lump length threshold.
		/// </summary>
		public override void Flush()
		{
			processBuffer();

			if ( m_Buffer.Length != 0 )
			{
				byte[] lump = makeLump( m_Buffer, null );
				m_Out.Write( lump, 0, lump.Length );
				m_Buffer = new byte[0];
			}

			m_Out.Flush();
		}

		/// <summary>
		/// Order matters: remaining data lumps must be written and hashed before the hash is
		/// finalised, since the final lump carries that hash. After this the stream is closed and
		/// m_SHA1 cannot take more blocks.
		/// </summary>
		public void Finish()
		{
			byte[] lump = null;

			if ( m_Buffer.Length != 0 )
			{
				// Process anything left in the buffer before the final
				// lump carrying the hash is written.
				processBuffer();

				Utils.DebugWrite( "LumpedOutputStream.Finish", "Processing final " + m_Buffer.Length.ToString() + " bytes from internal buffer" );

				lump = makeLump( m_Buffer, null );

				Utils.DebugWrite( "LumpedOutputStream.Finish", "Writing " + lump.Length.ToString() + " bytes to stream" );

				m_Out.Write( lump, 0, lump.Length );

				m_Buffer = new byte[0];
			}

			Utils.DebugWrite( "LumpedOutputStream.Finish", "Creating final lump" );

			Dictionary<string, string> parms = new Dictionary<string, string>();

			// Write out our hash comparison value in an extended lump since it's vital
			byte[] nodata = new byte[0];
			m_SHA1.TransformFinalBlock( nodata, 0, nodata.Length );

			String hash = Utils.Array.ByteArray2HexString( m_SHA1.Hash );

			parms.Add( "SHA1", hash );

			// m_Buffer is empty here, so this lump carries only the SHA1 parameter and no data,
			// which is how the reader tells it apart.
			lump = makeLump( m_Buffer, parms );

			Utils.DebugWrite( "LumpedOutputStream.Finish", "Writing " + lump.Length.ToString() + " bytes to stream" );

			m_Out.Write( lump, 0, lump.Length );

			m_Out.Close();
		}

		public override int Read( byte[] buffer, int offset, int count )
		{
			throw new NotSupportedException( "LumpedOutputStream does not support reading." );
		}

		public override long Seek( long offset, SeekOrigin origin )
		{
			throw new NotSupportedException( "LumpedOutputStream does not support seeking." );
		}

		public override void SetLength( long value )
		{
			throw new NotSupportedException( "LumpedOutputStream does not support seeking." );
		}

		public override bool CanRead
		{
			get { return false; }
		}

		public override bool CanSeek
		{
			get { return false; }
		}

		public override bool CanWrite
		{
			get { return true; }
		}

		public override long Length
		{
			get { throw new NotSupportedException( "LumpedOutputStream does not support seeking." ); }
		}

		public override long Position
		{
			get { throw new NotSupportedException( "LumpedOutputStream does not support seeking." ); }
			set { throw new NotSupportedException( "LumpedOutputStream does not support seeking." ); }
		}

		private void processBuffer()
		{
			while ( m_Buffer.Length >= CHUNKSIZE )
			{
				Utils.DebugWrite( "LumpedOutputStream.processBuffer", "Processing " + CHUNKSIZE.ToString() + " bytes from internal buffer" );

				byte[] lump = makeLump( Utils.Array.Slice( m_Buffer, 0, CHUNKSIZE ), null );

				Utils.DebugWrite( "LumpedOutputStream.processBuffer", "Writing " + lump.Length.ToString() + " bytes to stream" );

				m_Out.Write( lump, 0, lump.Length );

				m_Buffer = Utils.Array.Shift( m_Buffer, CHUNKSIZE );

				Utils.DebugWrite( "LumpedOutputStream.processBuffer", m_Buffer.Length.ToString() + " bytes remaining in internal buffer" );
			}
		}

		private byte[] makeLump( byte[] input, Dictionary<string, string> parms )
		{
			// 50176 bytes is 48 KB plus 1 KB, room for the header and a body that is at most the
			// 48 KB input when stored.
			byte[] output = new byte[50176];

			if ( input.Length > CHUNKSIZE )
			{
				throw new Exception( "Input data larger than maximum chunk size." );
			}

			Utils.DebugWrite( "LumpedOutputStream.makeLump", "Generating lump from " + input.Length.ToString() + " input bytes" );

			// The uncompressed input is hashed, matching the reader, which hashes decoded data.
			m_SHA1.TransformBlock(
					input,
					0,
					input.Length,
					input,
					0
					);

			// Begin generating our lump
			output[0] = 0x28;
			output[1] = 0xBE;

			Utils.Number.Int2LittleEndianByteArray( input.Length ).CopyTo( output, 0x0A );

			string parmstring = "";
			if ( parms != null )
			{
				foreach ( string key in parms.Keys )
				{
					Utils.DebugWrite( "LumpedOutputStream.makeLump", "Parameter: " + key + "=" + parms[key] );
					parmstring = parmstring + key + "=" + parms[key] + ";";
				}
			}

			// headlength is the header length, including the closing 0x03 marker byte.
			int headlength = 16;

			if ( parmstring.Length > 0 )
			{
				// store parameters starting right after the leader and before the closing marker byte
				Encoding.ASCII.GetBytes( parmstring ).CopyTo( output, 15 );
				headlength = 16 + parmstring.Length;
			}

			Utils.DebugWrite( "LumpedOutputStream.makeLump", "Header length = " + headlength.ToString() );

			// Header always ends with a 0x03 marker byte
			output[headlength-1] = 0x03;

			int bodylength = 0;
			bool used_zip = false;

			if ( input.Length != 0 )
			{
				// don't bother with deflate/zip on nothing

				// attempt to zip data
				if ( m_UseCompression )
				{
					m_Zip.Reset();
					m_Zip.SetInput( input, 0, input.Length );
					m_Zip.Finish();

					// Deflate is given only the space left after the header, so output larger than
					// that is truncated; the result is only used when smaller than the input.
					bodylength = m_Zip.Deflate( output, headlength, output.Length - headlength );
					Utils.DebugWrite( "LumpedOutputStream.makeLump", "Compression ratio: " + Utils.Number.CompressionRatio( bodylength, input.Length ).ToString( "0.0%" ) );

					// Only use it if the resulting data is really smaller
					if ( bodylength < input.Length )
					{
						// ok, use zip
						used_zip = true;
					}
				}

				// We're not using the zipped data,
				// so copy the data as-is and set the length value
				if ( !used_zip )
				{
					Array.Copy( input, 0, output, headlength, input.Length );
					bodylength = input.Length;
				}
			}

			Utils.DebugWrite( "LumpedOutputStream.makeLump", "Data length = " + bodylength.ToString() );

			// Regardless of which data we use, account for the data size field
			Utils.Number.Int2LittleEndianByteArray( headlength + bodylength ).CopyTo( output, 2 );

			Utils.Number.Int2LittleEndianByteArray( bodylength ).CopyTo( output, 6 );

			output[0x0E] = ( used_zip == true ) ? (byte)0x01 : (byte)0x00;

			return Utils.Array.Slice( output, 0, headlength + bodylength );
		}
	}
}
