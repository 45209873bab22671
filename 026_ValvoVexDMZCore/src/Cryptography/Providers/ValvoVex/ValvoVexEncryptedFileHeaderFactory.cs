/*
 * Creates ValvoVex headers for writing and parses them for reading. A new header gets None when
 * SystemSettings.DisableEncryption is true and Rijndael otherwise; the flag is read on each
 * Create, so the header records the setting at its creation.
 */
using System;
using System.IO;

using ValvoVex.DMZ.Cryptography.Contracts;

namespace ValvoVex.DMZ.Core.Cryptography.Providers.ValvoVex
{
	public sealed class ValvoVexEncryptedFileHeaderFactory : IEncryptedMessageHeaderFactory
	{
		#region IEncryptedStreamFactory Members

		public IEncryptedMessageHeader Create(BaseKey baseKey)
		{
			return new ValvoVexEncryptedFileHeader(baseKey)
				{
					Algorithm =
						(SystemSettings.DisableEncryption
							? ValvoVexEncryptedFileHeader.EncryptionAlgorithm.None
							: ValvoVexEncryptedFileHeader.EncryptionAlgorithm.Rijndael)
				};
		}

		public IEncryptedMessageHeader ReadFromStream(Stream stream, Func<byte[], BaseKey> baseKeyProvider)
		{
			return new ValvoVexEncryptedFileHeader(stream, baseKeyProvider);
		}

		#endregion
	}
}
