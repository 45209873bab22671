using System;
using ValvoVex.Licensing;

namespace ValvoVex.DMZ.Core.Win32
{
    /// <summary>
    /// Error codes the licence decoders answer with.
    /// </summary>
    internal static class LicenseDecoderErrors
    {
        public const int NotLicensed = 1;
        public const int KeyNotVerified = 2;
        public const int FileNotFound = 3;

        public static string ToDescription(int errorCode)
        {
            switch (errorCode)
            {
                case 0: return "No error";
                case NotLicensed: return "The feature is not licensed";
                case KeyNotVerified: return "The licence could not be verified";
                case FileNotFound: return "The licence file was not found";
                default: return "Unknown licence error " + errorCode;
            }
        }
    }

    /// <summary>
    /// Decodes a licence key. The key format and its verification keys are not part of this tree,
    /// so no key is accepted: LoadKey reports that the licence could not be verified and every
    /// feature answers "not licensed".
    /// </summary>
    public class LicenseKeyDecoder : ILicDecoder
    {
        private bool _loaded;

        public int LoadKey(string licenseKey, int product)
        {
            _loaded = false;
            return LicenseDecoderErrors.KeyNotVerified;
        }

        public int CheckFeature(int feature, ref int Limit, ref int DaysLeft, ref bool Production, ref string Serial)
        {
            return LicenseDecoderErrors.NotLicensed;
        }

        public int CheckFeature(int feature, ref int Limit, ref int DaysLeft)
        {
            return LicenseDecoderErrors.NotLicensed;
        }

        public string ErrorCodeToDesc(int ErrCode)
        {
            return LicenseDecoderErrors.ToDescription(ErrCode);
        }
    }

    /// <summary>
    /// Decodes a licence file. The file format and its verification keys are not part of this
    /// tree, so no file is accepted: LoadFile reports that the file is missing or could not be
    /// verified, and every feature answers "not licensed".
    /// </summary>
    public class LicenseFileDecoder : ILicDecoder
    {
        public int LoadFile(string licenseFile)
        {
            if (string.IsNullOrEmpty(licenseFile) || !System.IO.File.Exists(licenseFile))
                return LicenseDecoderErrors.FileNotFound;
            return LicenseDecoderErrors.KeyNotVerified;
        }

        public int CheckFeature(int feature, ref int Limit, ref int DaysLeft, ref bool Production, ref string Serial)
        {
            return LicenseDecoderErrors.NotLicensed;
        }

        public int CheckFeature(int feature, ref int Limit, ref int DaysLeft)
        {
            return LicenseDecoderErrors.NotLicensed;
        }

        public string ErrorCodeToDesc(int ErrCode)
        {
            return LicenseDecoderErrors.ToDescription(ErrCode);
        }
    }
}
