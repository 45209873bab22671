using System;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Builds the product's hidden keys from their seeds. The derivation is not part of this tree
    /// and is not rebuilt here: every call fails plainly.
    /// </summary>
    public static class CGKI
    {
        public static string GKIS(long a, long b, long c, long d, long e)
        {
            throw new NotSupportedException("CGKI.GKIS: hidden keys are not available in this build.");
        }

        public static string GKIS(string keyId)
        {
            throw new NotSupportedException("CGKI.GKIS: hidden keys are not available in this build.");
        }
    }

    /// <summary>
    /// Decodes the product's hidden strings. The decoding is not part of this tree and is not
    /// rebuilt here: every call fails plainly.
    /// </summary>
    public class CGetK
    {
        public string DoD(string encoded)
        {
            throw new NotSupportedException("CGetK.DoD: hidden strings are not available in this build.");
        }
    }
}
