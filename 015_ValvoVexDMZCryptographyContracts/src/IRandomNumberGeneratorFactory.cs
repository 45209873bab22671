/*
 * Supplies a RandomNumberGenerator instance on request.
 */
using System.Security.Cryptography;

namespace ValvoVex.DMZ.Cryptography.Contracts
{
    public interface IRandomNumberGeneratorFactory
    {
        RandomNumberGenerator GetRng();
    }
}
