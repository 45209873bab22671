/*
 * Signs on into the given globals from sign-on info, optionally checking MFA and the security
 * notice, or with a code and verifier.
 */
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.WebApi.Auth.Signon
{
    public interface ISignonManager
    {
        bool DoSignon(SignonInfoDto signonInfo, SILGlobals globals, bool checkMfa = true, bool promptMfa = true, bool checkAcceptSecurityNotice = true);
        bool DoCodeSignon(
            SignonInfoDto signonInfoDto,
            SILGlobals globals,
            string code,
            string codeVerifier);
    }
}
