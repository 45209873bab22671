/*
 * Exceptions thrown at startup when no installed version is found, or when the installed one is
 * below MinimumRequiredVersion.
 */
using System;

namespace LocalFsToAzureBlobs.Exceptions
{
    internal class MissingVersionException : Exception
    {
        public MissingVersionException() : base()
        {
        }
    }

    internal class UnsupportedVersionException : Exception
    {
        public readonly string MinimumRequiredVersion;

        public UnsupportedVersionException(string MinimumRequiredVersion) : base()
        {
            this.MinimumRequiredVersion = MinimumRequiredVersion;
        }
    }
}
