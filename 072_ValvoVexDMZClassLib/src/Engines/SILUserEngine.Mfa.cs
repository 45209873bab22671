using System;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>A device a user trusts for multi-factor sign-on: its token and when the trust ends.</summary>
    public class SILMFATrustedDevice
    {
        public string Token { get; set; }
        public DateTime ExpireDate { get; set; }
    }

    public partial class SILUserEngine
    {
        /// <summary>
        /// Trusts the caller's device for multi-factor sign-on. The schema has no table of trusted
        /// devices, so none is added and the answer is null (the token grant then returns no device
        /// token).
        /// </summary>
        public SILMFATrustedDevice UserAddMFATrustedDevice(string osBrand, string agentBrand)
        {
            return null;
        }
    }
}
