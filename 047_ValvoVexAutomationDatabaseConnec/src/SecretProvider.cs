/*
 * Supplies the fixed license key string passed to the crypto classes' constructors.
 */
using System;

namespace ValvoVex.Automation.DatabaseConnectionProvider
{
    internal static class SecretProvider
    {
        const string VALVOVEX_CRYPTO_KEY = "<VALVOVEX_CRYPTO_LICENSE_KEY>";
        internal static String GetValvoVexCryptoKey()
        {
            return VALVOVEX_CRYPTO_KEY;
        }
    }
}
