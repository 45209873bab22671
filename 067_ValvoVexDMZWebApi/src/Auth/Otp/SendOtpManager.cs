/*
 * Emails a one-time verification code during multi-factor sign-on and returns the user's masked
 * email. It resolves the MFA access token to stored sign-on info, builds globals on a newly issued
 * session and re-runs sign-on. It then requires that the institution allows email MFA, that the
 * user has an email and that email MFA setup is complete. MFA arguments are saved to the session
 * only after the code is sent, and each failed step throws an authorization or forbidden exception
 * with a looked-up message.
 */
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.WebApi.Auth.Session;
using ValvoVex.DMZ.WebApi.Auth.Signon;
using ValvoVex.DMZ.WebApi.Auth.Tokens;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Infrastructure.ExceptionHandling;
using ValvoVex.DMZ.WebApi.Infrastructure.LinkBuilder;
using ValvoVex.DMZ.WebApi.Models;
using ValvoVex.DMZ.WebApi.Models.Auth;
using System.Dynamic;
using System.Security.Claims;
using System.Web;

namespace ValvoVex.DMZ.WebApi.Auth.Otp
{
    public class SendOtpManager : ISendOtpManager
    {
        private readonly ISignonManager _signonManager;
        private readonly IMfaAccessTokenStorage _mfaAccessTokenStorage;
        private readonly ISessionStorage _sessionStorage;
        private readonly IGlobsFactory _globsFactory;
        private readonly ISILGetMsg _silGetMsg;
        private readonly ISilEngineFactory _silEngineFactory;

        public SendOtpManager(
            ISignonManager signonManager,
            IMfaAccessTokenStorage mfaAccessTokenStorage,
            ISessionStorage sessionStorage,
            IGlobsFactory globsFactory,
            ISILGetMsg silGetMsg,
            ISilEngineFactory silEngineFactory)
        {
            _signonManager = signonManager;
            _mfaAccessTokenStorage = mfaAccessTokenStorage;
            _sessionStorage = sessionStorage;
            _globsFactory = globsFactory;
            _silGetMsg = silGetMsg;
            _silEngineFactory = silEngineFactory;
        }

        public SendOtpResponseModel Send(SendOtpDto sendOtpDto, HttpContextBase context)
        {
            SignonInfoDto signonInfoDto = null;
            // A null or empty token skips the lookup and leaves signonInfoDto null for the check
            // below.
            if (!string.IsNullOrEmpty(sendOtpDto.MfaAccessToken))
            {
                signonInfoDto = _mfaAccessTokenStorage.GetTokenInfo(sendOtpDto.MfaAccessToken);
            }

            // ThrowAuthorizationError always throws, so code past this block never sees a null
            // signonInfoDto.
            if (signonInfoDto == null)
            {
                ThrowAuthorizationError();
            }

            var globals = GetGlobals(context);
            // The globals sit on a fresh session, but objSession is pointed at the session id
            // stored with the MFA token before sign-on runs.
            globals.objSession = signonInfoDto.SessionId;
            // The MFA and security-notice checks are off and MFA prompting is on; a false result
            // is reported as an authorization failure.
            var isSignonSucceed = _signonManager.DoSignon(signonInfoDto, globals, checkMfa: false, promptMfa: true, checkAcceptSecurityNotice: false);
            if (!isSignonSucceed)
            {
                ThrowAuthorizationError();
            }

            // The institution check and the setup check share message 90511; only a missing email
            // gets its own message, 30514.
            if (!globals.objUser.IsMFAEmailAllowedByInst())
            {
                ThrowForbiddenError(90511);
            }

            if (!globals.objUser.HasEmail())
            {
                ThrowForbiddenError(30514);
            }

            if (!globals.objUser.IsMFAEmailSetupCompleted())
            {
                ThrowForbiddenError(90511);
            }

            var isEmailSent = _silEngineFactory.GetGlobalEngine(globals).SendMFAVerificationCodeNotification(false);
            if (!isEmailSent)
            {
                ThrowAuthorizationError();
            }

            // Reached only after a successful send, so a failed send leaves no MFA arguments saved
            // by this call.
            globals.SaveArgumentsToSessionForMFA(false);

            return new SendOtpResponseModel
            {
                User = new SendOtpUserModel
                {
                    MaskedEmail = SILUtility.MaskEmail(globals.objUser.Email)
                }
            };
        }

        private SILGlobals GetGlobals(HttpContextBase context)
        {
            var session = _sessionStorage.IssueNewSession(context);
            _globsFactory.SetParams(
                context.Request,
                context.Response,
                session,
                context.Application);

            return _globsFactory.GetGlobals(mapSession: false);
        }

        /// <summary>
        /// Every authorization failure here uses message 90006, so the client cannot tell which
        /// check failed.
        /// </summary>
        private void ThrowAuthorizationError()
        {
            throw new ValvoVexAuthorizationException(_silGetMsg.GetMsg(90006));
        }

        private void ThrowForbiddenError(int messageCode)
        {
            throw new ValvoVexForbiddenException(_silGetMsg.GetMsg(messageCode));
        }
    }
}
