using System;
using ValvoVex.DMZ.Core;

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
        /// <summary>How long a device stays trusted.</summary>
        public const int MFA_TRUSTED_DEVICE_DAYS = 30;

        /// <summary>
        /// Trusts the caller's device for multi-factor sign-on where the organization allows it
        /// (institutions.MFAAllowTrustDevice): a new token kept with the device's system and agent
        /// (usermfatrusteddevices), which a later sign-on of the user may give instead of a code
        /// until it expires. Null where devices may not be trusted.
        /// </summary>
        public SILMFATrustedDevice UserAddMFATrustedDevice(string osBrand, string agentBrand)
        {
            Engine.ClearError();
            if (!int.TryParse(User.Inst["MFAAllowTrustDevice"], out int allowed) || allowed == 0)
                return null;
            var bytes = new byte[32];
            Core.Cryptography.RNG.GetBytes(bytes);
            var device = new SILMFATrustedDevice
            {
                Token = BitConverter.ToString(bytes).Replace("-", string.Empty),
                ExpireDate = DateTime.Now.AddDays(MFA_TRUSTED_DEVICE_DAYS)
            };
            if (!Exec("INSERT INTO usermfatrusteddevices (InstID, Username, Token, OSBrand, AgentBrand, CreateStamp, ExpireStamp) VALUES (@i, @u, @t, @o, @a, @now, @e)",
                    P("@i", User.InstID, "@u", User.Username, "@t", device.Token, "@o", osBrand, "@a", agentBrand, "@now", DateTime.Now, "@e", device.ExpireDate)))
                return null;
            Engine.LogAuditLong(AuditLogActions.User.AddMFATrustedDevice, User.InstID, User.Username, 0, string.Empty, 0, string.Empty, User.Username, User.LoginName,
                User.IPAddress, 0, parm1: osBrand, parm2: agentBrand);
            return device;
        }
    }
}
