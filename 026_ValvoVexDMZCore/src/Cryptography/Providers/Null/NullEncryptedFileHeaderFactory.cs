/*
 * Both methods return a new, empty NullEncryptedFileHeader and ignore the key, the stream and the
 * key provider, so reading consumes no bytes from the stream.
 */
using System;
using System.IO;

using ValvoVex.DMZ.Cryptography.Contracts;

namespace ValvoVex.DMZ.Core.Cryptography.Providers.Null
{
	public sealed class NullEncryptedFileHeaderFactory : IEncryptedMessageHeaderFactory
	{
		#region IEncryptedStreamFactory Members

		public IEncryptedMessageHeader Create(BaseKey orgKey)
		{
			return new NullEncryptedFileHeader();
		}

		public IEncryptedMessageHeader ReadFromStream(Stream stream, Func<byte[], BaseKey> baseKeyProvider)
		{
			return new NullEncryptedFileHeader();
		}

		#endregion
	}
}
