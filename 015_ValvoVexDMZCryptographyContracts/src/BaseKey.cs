/*
 * Holds a key's identifier and its key material as raw byte arrays.
 */
using System;

namespace ValvoVex.DMZ.Cryptography.Contracts
{
    [Serializable]
    public class BaseKey
    {
        public byte[] IdBytes;
        public byte[] KeyBytes;
    }
}
