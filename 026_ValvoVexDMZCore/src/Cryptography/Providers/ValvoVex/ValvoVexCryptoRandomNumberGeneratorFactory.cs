/*
 * Returns a new RNGCryptoServiceProvider, the platform's cryptographic random generator, on every
 * call; the caller disposes it.
 */
using System.Security.Cryptography;

using ValvoVex.DMZ.Cryptography.Contracts;

namespace ValvoVex.DMZ.Core.Cryptography.Providers.ValvoVex
{
	public sealed class ValvoVexCryptoRandomNumberGeneratorFactory : IRandomNumberGeneratorFactory
	{
		#region IRandomNumberGeneratorFactory Members

		public RandomNumberGenerator GetRng()
		{
			return new RNGCryptoServiceProvider();
		}

		#endregion
	}
}
