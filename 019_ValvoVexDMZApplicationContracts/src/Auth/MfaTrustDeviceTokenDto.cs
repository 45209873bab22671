/*
 * Plain data holder pairing a token string with its expiry DateTime.
 */
using System;

namespace ValvoVex.DMZ.Application.Contracts.Auth
{

    public class MfaTrustDeviceTokenDto
    {
        public string Token { get; set; }
        public DateTime ExpireDate { get; set; }
    }
}
