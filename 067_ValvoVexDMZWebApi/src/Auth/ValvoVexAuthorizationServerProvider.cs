/*
 * Issues OAuth tokens from an OWIN authorization server for password, session-cookie,
 * one-time-password and authorization-code grants, and prepares revoke-token and send-OTP
 * requests. MatchEndpoint runs first on every request: it flags token requests, and for revoke and
 * send-OTP paths it stores a DTO in the OWIN context for later handlers. The password, OTP and
 * code grants each issue a new session, build SILGlobals for it and run a sign-on. The session
 * grant instead looks up the session named by the ASP.NET session cookie. On success a ticket is
 * built with session, username, institution, IP and nonce claims; on failure an OAuth error is
 * set, plus extra response headers for MFA and security-notice cases. Refresh grants reset the
 * session expiry and replace the nonce, and TokenEndpoint copies trusted-device properties from
 * the ticket into the token response.
 */
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.IoC;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Session;
using ValvoVex.DMZ.WebApi.Auth.Session;
using ValvoVex.DMZ.WebApi.Auth.Signon;
using ValvoVex.DMZ.WebApi.Auth.Signon.ErrorHeaders;
using ValvoVex.DMZ.WebApi.Auth.Tokens;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Infrastructure.ExceptionHandling;
using Microsoft.Owin;
using Microsoft.Owin.Security;
using Microsoft.Owin.Security.OAuth;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net;
using System.Security.Claims;
using System.Threading.Tasks;
using System.Web;
using System.Web.Http;

namespace ValvoVex.DMZ.WebApi.Auth
{
    public class ValvoVexAuthorizationServerProvider : OAuthAuthorizationServerProvider
    {
        /// <summary>
        /// Claim type that carries the session id; GrantRefreshToken reads it back to reset that
        /// session's expiry.
        /// </summary>
        public const string SESSION_ID = "SessionId";
        /// <summary>
        /// Claim type for the nonce; AddUniqueClaims removes any existing nonce claims and adds a
        /// new one, so an issued or refreshed ticket carries a single nonce claim.
        /// </summary>
        public const string NONCE_ID = "Nonce";
        /// <summary>
        /// Path suffixes are matched with a case-insensitive EndsWith against the local path, so
        /// "/api/token" matches only this one, and "/api/token/revoke" matches only the revoke
        /// suffix.
        /// </summary>
        public const string TOKEN_URL_PART = @"/token";
        public const string TOKEN_REVOKE_URL_PART = @"/token/revoke";
        public const string SEND_OTP_URL_PART = @"/token/otp";
        /// <summary>
        /// Keys under which MatchEndpoint stores its DTOs in the OWIN environment for code that
        /// runs later in the same request.
        /// </summary>
        public const string TOKEN_REVOKE_DTO_CONTEXT_NAME = "revokeTokenDto";
        public const string SEND_OTP_DTO_CONTEXT_NAME = "sendOtpDto";
        public const string AUTHORIZATION_HEADER_NAME = "Authorization";

        /// <summary>
        /// Form field name for the MFA access token that a failed sign-on returns in the MFA
        /// headers and that the client sends back on the otp grant.
        /// </summary>
        public const string MFA_ACCESS_TOKEN_NAME = "mfa_access_token";
        /// <summary>
        /// Form keys must stay lowercase: GetFormParameters lowercases every key and GetFormParam
        /// looks keys up exactly, so a key with capitals here would never be found.
        /// </summary>
        public const string USERNAME_PARAM_NAME = "username";
        public const string PASSWORD_PARAM_NAME = "password";
        public const string ORG_ID_PARAM_NAME = "orgid";
        public const string LANGUAGE_PARAM_NAME = "language";
        public const string ACCEPT_SECURITY_NOTICE_PARAM_NAME = "accept_security_notice";

        /// <summary>
        /// These names serve both as form fields and as ticket property keys that TokenEndpoint
        /// echoes into the token response.
        /// </summary>
        public const string MFA_TRUST_DEVICE_TOKEN = "mfa_trust_device_token";
        public const string MFA_REMEMBER_THIS_DEVICE = "mfa_remember_this_device";
        public const string MFA_TRUST_DEVICE_TOKEN_EXPIRE_DATE = "mfa_trust_device_token_expire_date";

        /// <summary>
        /// Source of every service the handlers use; the grant handlers run their work inside its
        /// RunAsync.
        /// </summary>
        private readonly IIocContainer _container;

        public ValvoVexAuthorizationServerProvider(IIocContainer container)
        {
            _container = container;
        }

        /// <summary>
        /// Accepts every client without reading a client id or secret; the Task.Run only wraps the
        /// synchronous Validated call.
        /// </summary>
        public override async Task ValidateClientAuthentication(OAuthValidateClientAuthenticationContext context)
        {
            await Task.Run(() =>
            {
                return context.Validated();
            });
        }

        /// <summary>
        /// The three path checks are independent ifs rather than else-ifs, but each suffix rules
        /// out the others, so at most one branch runs for a given path.
        /// </summary>
        public override async Task MatchEndpoint(OAuthMatchEndpointContext context)
        {
            var path = context.Request.Uri.LocalPath;
            if (IsTokenRequest(path))
            {
                context.MatchesTokenEndpoint();
            }
            if (IsRevokeTokenRequest(path))
            {
                // The token comes from the first form field's first value, whatever that field is
                // named.
                var token = await GetTokenToRevokeFromBody(context.Request);

                if (token != null)
                {
                    var revokeToken = new RevokeTokenDto();
                    // A token found in refresh-token storage is revoked as a refresh token;
                    // anything else is treated as an access token.
                    if (_container.GetInstance<IRefreshTokenStorage>().DoesTicketExist(token))
                    {
                        revokeToken.RefreshTokenRevokeRequired = true;
                    }
                    else
                    {
                        // Access-token revocation puts the token into the Authorization header as
                        // a bearer value, so a request that already has that header is rejected
                        // before the header would be added twice.
                        if (context.Request.Headers.ContainsKey(AUTHORIZATION_HEADER_NAME))
                        {
                            throw new ValvoVexBadRequestException("Authorization header not expected");
                        }
                        AddAuthTokenToRequest(token, context.Request);
                        revokeToken.AccessTokenRevokeRequired = true;
                    }
                    revokeToken.TokenToRevoke = token;
                    // Later revoke handling finds the DTO in the OWIN context under this name.
                    context.OwinContext.Set(TOKEN_REVOKE_DTO_CONTEXT_NAME, revokeToken);
                }
                else
                {
                    // A revoke request with no form value at all is refused with a localized
                    // message.
                    throw new ValvoVexAuthorizationException(_container.GetInstance<ISILGetMsg>().GetMsg(90006));
                }
            }
            // Only POST counts here; the method comparison is ordinal and case-sensitive.
            if (IsSendOtpRequest(path, context.Request.Method))
            {
                // Unlike GetFormParam, this lookup matches the mfa_access_token key
                // case-insensitively.
                var otp = await GetMfaTokenFromBody(context.Request);

                if (!string.IsNullOrEmpty(otp))
                {
                    var sendOtpDto = new SendOtpDto
                    {
                        MfaAccessToken = otp
                    };
                    context.OwinContext.Set(SEND_OTP_DTO_CONTEXT_NAME, sendOtpDto);
                }
                else
                {
                    throw new ValvoVexAuthorizationException(_container.GetInstance<ISILGetMsg>().GetMsg(90006));
                }
            }
        }

        /// <summary>
        /// Runs the password grant: OWIN has already parsed username and password, and this method
        /// adds the remaining form fields, signs on, and turns the result into either a ticket or
        /// an error with optional extra headers.
        /// </summary>
        public override async Task GrantResourceOwnerCredentials(OAuthGrantResourceOwnerCredentialsContext context)
        {
            await _container.RunAsync(async () =>
            {
                var(logger, storage, globsFactory, mfaAccessTokenStorage) = ResolveDependencies(_container);

                // Only records whether HttpContext.Current exists on this thread.
                logger.LogMessage(LogLev.Debug, (HttpContext.Current == null ? "HttpContext.Current is null" : "HttpContext.Current is not null"));

                var httpContext = GetHttpContextFromOwinContext(context.OwinContext);
                // The session is issued before the format check because GetGlobals needs a
                // session, and the globals supply the localized error text even for rejected
                // requests.
                var newSession = storage.IssueNewSession(httpContext);
                var globals = GetGlobals(httpContext, globsFactory, newSession);

                // An empty username or password stops the grant before any sign-on is tried.
                if (!IsValidGrantFormat(context))
                {
                    logger.LogMessage(LogLev.Debug, "Invalid grant format. Method: GrantResourceOwnerCredentials Username: " + context.UserName);
                    context.SetError("invalid_grant", GetInvalidGrantErrorMessage(globals));
                    return;
                }

                var formParameters = await GetFormParameters(context.OwinContext);

                // Form fields that are missing become null; AcceptSecurityNotice is false unless
                // the field parses as a boolean true.
                var signonInfo = new SignonInfoDto
                {
                    LoginName = context.UserName,
                    Password = context.Password,
                    OrgId = GetFormParam(formParameters, ORG_ID_PARAM_NAME),
                    Language = GetFormParam(formParameters, LANGUAGE_PARAM_NAME),
                    SessionId = newSession,
                    AcceptSecurityNotice = GetFormAcceptNoticeParam(formParameters),
                    MfaTrustDeviceToken = GetFormParam(formParameters, MFA_TRUST_DEVICE_TOKEN)
                };

                // On failure, the user's error code chooses the response, checked in this order:
                // MFA required, MFA setup required, security notice required, then the common
                // message.
                if (!_container.GetInstance<ISignonManager>().DoSignon(signonInfo, globals, true, true, true))
                {
                    string errorDescription;
                    if (SignonErrorIndicatesMfaRequired(globals))
                    {
                        errorDescription = GetMfaRequiredMessage(globals);
                        // The MFA token is stored with the sign-on info and an empty-identity
                        // ticket; the client returns it as mfa_access_token on the otp grant,
                        // where GetOtpSignonSettings gets the sign-on info back.
                        var mfaAccessToken = mfaAccessTokenStorage.CreateNewToken(signonInfo, GetNewAuthenticationTicket(context), globals);
                        var sessionVars = GetMfaSupportedMethodsInfo(globals.objUser);

                        SetMfaRequiredErrorHeader(context.Response.Headers, errorDescription, mfaAccessToken, sessionVars, globals.objUser);
                    }
                    else if (SignonErrorIndicatesMfaSetupRequired(globals))
                    {
                        errorDescription = GetMfaSetupRequiredMessage(globals);

                        SetMfaSetupRequiredErrorHeader(context.Response.Headers, errorDescription);
                    }
                    else if (SignonErrorIndicatesAcceptSecurityNoticeRequired(globals))
                    {
                        errorDescription = GetAcceptSecurityNoticeRequiredErrorMessage(globals);

                        SetAcceptSecurityNoticeRequiredErrorHeader(context.Response.Headers, errorDescription, globals.objUser);
                    }
                    else
                    {
                        // Gives the password-change message when the user must change password,
                        // and the generic invalid-grant message otherwise.
                        errorDescription = GetSignonErrorCommonMessage(globals);
                    }

                    logger.LogMessage(LogLev.Debug, "Invalid signon result. Method: GrantResourceOwnerCredentials Error: " + errorDescription);
                    // Any headers set above go out with this invalid_grant error response.
                    context.SetError("invalid_grant", errorDescription);
                    return;
                }

                // The identity uses the server's configured authentication type so the issued
                // token matches the bearer middleware's scheme.
                var claimsIdentity = new ClaimsIdentity(context.Options.AuthenticationType);

                SetSignonClaims(logger, globals, newSession.SessionId, claimsIdentity);

                logger.LogMessage(LogLev.Debug, "Method: GrantResourceOwnerCredentials New session id: " + newSession.SessionId);

                // GetTicketProperties marks the ticket refreshable and stamps IssuedUtc with the
                // current time.
                var ticket = new AuthenticationTicket(claimsIdentity, GetTicketProperties());
                context.Validated(ticket);
            });
        }

        /// <summary>
        /// Called when an unsupported OAuth grant type has been specified.
        /// </summary>
        /// <param name="context"></param>
        public override async Task GrantCustomExtension(OAuthGrantCustomExtensionContext context)
        {
            // OWIN calls this for grant types it does not handle itself; the type names are
            // compared ignoring case, and any other name gets a bare invalid_grant.
            await _container.RunAsync(async () =>
            {
                if (IsSessionGrantType(context))
                {
                    await GrantSessionToken(context);
                }
                else if (IsOtpGrantType(context))
                {
                    await GrantOtpToken(context);
                }
                else if (IsCodeGrantType(context))
                {
                    await GrantAuthorizationCodeToken(context);
                }
                else
                {
                    context.SetError("invalid_grant");
                }
            });
        }

        public override async Task GrantRefreshToken(OAuthGrantRefreshTokenContext context)
        {
            await _container.RunAsync(() =>
            {
                // The session storage is the only service used here apart from the logger.
                var (logger, storage, globsFactory, mfaAccessTokenStorage) = ResolveDependencies(_container);

                var authTicket = context.Ticket;
                // The session claim is read before AddUniqueClaims swaps the nonce; the identity
                // keeps its other claims, so the refreshed token carries the same session id.
                var sessionClaim = authTicket.Identity.FindFirst(SESSION_ID);
                AddUniqueClaims(authTicket.Identity);
                // Prints True when the session claim is missing, so "SessionClaim: True" marks a
                // ticket that will not be refreshed.
                logger.LogMessage(LogLev.Debug, string.Format("Method: {0} SessionClaim: {1}", nameof(GrantRefreshToken), (sessionClaim == null)));
                // Without a session claim the ticket is neither validated nor given an error, so
                // the refresh is not granted.
                if (sessionClaim != null)
                {
                    storage.ResetSessionExpireTime(sessionClaim.Value);

                    context.Validated(authTicket);
                }
            });
        }

        /// <summary>
        /// Copies a ticket property into the token response when its key contains either
        /// trusted-device name; "mfa_trust_device_token_expire_date" contains both names but is
        /// added once, because Any stops at the first match.
        /// </summary>
        public override Task TokenEndpoint(OAuthTokenEndpointContext context)
        {
            foreach (KeyValuePair<string, string> property in context.Properties.Dictionary)
            {
                // The list is rebuilt for each property; only its two names matter.
                var mfaResponseFields = new List<string> { MFA_TRUST_DEVICE_TOKEN, MFA_TRUST_DEVICE_TOKEN_EXPIRE_DATE };

                if (mfaResponseFields.Any(property.Key.Contains))
                {
                    context.AdditionalResponseParameters.Add(property.Key, property.Value);
                }
            }

            // Nothing here is awaited, so a completed task is returned.
            return Task.FromResult<object>(null);
        }

        /// <summary>
        /// Builds the empty-identity ticket handed to MFA token storage when an MFA token is
        /// created.
        /// </summary>
        private static AuthenticationTicket GetNewAuthenticationTicket(BaseValidatingTicketContext<OAuthAuthorizationServerOptions> context)
        {
            return new AuthenticationTicket(new ClaimsIdentity(context.Options.AuthenticationType), GetTicketProperties());
        }

        /// <summary>
        /// Grants a token for an existing server session named by the ASP.NET session cookie: the
        /// session is found, its user is looked up, and the grant acts as that user or as a guest.
        /// </summary>
        private async Task GrantSessionToken(OAuthGrantCustomExtensionContext context)
        {
            var(logger, storage, globsFactory, _) = ResolveDependencies(_container);

            // Without the ASP.NET session cookie there is nothing to look up, so the grant fails
            // at once.
            var sessionId = context.Request.Cookies["ASP.NET_SessionId"];

            if (sessionId == null)
            {
                context.SetError("invalid_grant");
                return;
            }

            // For this scenario, the validity of the session cookie is indicated by a matching session
            //   in the session handler's handler. So, teh first step is to locate the specific session.
            //   If we don't find it, the cookie is not valid and no session exists. Otherwise, we have
            //   access to the cookie's session object.
            sessionId = SILUtility.XHTMLClean(sessionId, true);

            // The globals below are built on this looked-up session instead of a new one.
            ISession session = storage.GetSession(sessionId);

            var httpContext = GetHttpContextFromOwinContext(context.OwinContext);
            SILGlobals globals = GetGlobals(httpContext, globsFactory, session);

            globals.objDebug.Log(LogLev.Debug, "GrantCustomExtension called with grant type " + context.GrantType);
            globals.objDebug.Log(LogLev.Debug, "GrantCustomExtension found session ID '" + sessionId + "' in cookie");

            // A missing language field becomes an empty culture id for ActAs.
            string cultureId = GetFormParam(await GetFormParameters(context.OwinContext), LANGUAGE_PARAM_NAME) ?? string.Empty;
            string tmpAccessCode = string.Empty;

            // DoSessionLookup also writes globals.OrgID and the access code through its ref
            // parameters, and both are used below.
            if (string.IsNullOrEmpty(sessionId) == false && DoSessionLookup(sessionId, globals, out string username, ref tmpAccessCode))
            {
                // For a guest session the user acts as a guest in the organization, with the
                // e-mail taken from the guest package that matches the access code.
                if (username == "Guest")
                {
                    string tmpAccessCodeEmail = GetGuestEmail(globals, tmpAccessCode);
                    globals.objUser.ActAsGuestInInst(Convert.ToInt32(globals.OrgID), tmpAccessCodeEmail);
                    globals.objSession.SetValue("MyUsername", username);
                    globals.objSession.SetValue("MyEmail", tmpAccessCodeEmail);
                    globals.objSession.SetValue("MyPkgAccessCode", tmpAccessCode);
                    // This is already sitting in the object but, in case that ever changes, set it again here
                    globals.objSession.SetValue("MyLangUser", globals.objI11N.GetLang());
                    // The session grant marks the session as coming from the web app, while
                    // SetSignonClaims, used by the other grants, stores false.
                    globals.objSession.SetValue("IsFromWebApp", SILUtility.BoolToStr(true));

                    // These claims are read from session values, so MyInstID and MyIPAddress come
                    // from whatever an earlier sign-on stored, such as the IP written by
                    // SetSignonClaims.
                    var guestTicket = GetAuthenticationTicket(logger, globals, context.Options.AuthenticationType, session);
                    context.Validated(guestTicket);
                    return;
                }
                // If ActAs fails, control falls through to the invalid_grant at the end.
                if (globals.objUser.ActAs(username, cultureId, (short)6, 0))
                {
                    globals.objSession.SetValue("MyUsername", username);
                    // This is already sitting in the object but, in case that ever changes, set it again here
                    globals.objSession.SetValue("MyLangUser", globals.objI11N.GetLang());
                    globals.objSession.SetValue("IsFromWebApp", SILUtility.BoolToStr(true));

                    var ticketSession = GetAuthenticationTicket(logger, globals, context.Options.AuthenticationType, session);
                    context.Validated(ticketSession);
                    return;
                }
            }
            context.SetError("invalid_grant");
        }

        /// <summary>
        /// Exchanges a code plus code_verifier for a ticket on a new session; the code is a
        /// URL-token-encoded UTF-8 string passed to DoCodeSignon.
        /// </summary>
        private async Task GrantAuthorizationCodeToken(OAuthGrantCustomExtensionContext context)
        {
            var (logger, storage, globsFactory, _) = ResolveDependencies(_container);

            var formParams = await GetFormParameters(context.OwinContext);
            // Values were cleaned by XHTMLClean when the form was read; they are passed through
            // XHTMLUnClean before decoding and comparison.
            var code = SILUtility.XHTMLUnClean(GetFormParam(formParams, "code"));
            var codeVerifier = SILUtility.XHTMLUnClean(GetFormParam(formParams, "code_verifier"));
            var httpContext = GetHttpContextFromOwinContext(context.OwinContext);

            var newSession = storage.IssueNewSession(httpContext);
            var globals = GetGlobals(httpContext, globsFactory, newSession);

            // Both values are required; the check runs after the session and globals exist so the
            // error can be localized.
            if (string.IsNullOrEmpty(code) || string.IsNullOrEmpty(codeVerifier))
            {
                context.SetError("invalid_grant", globals.objI11N.GetMsg(30508));
                return;
            }
            // An absent or non-numeric orgid falls back to globals.OrgID; int.Parse throws a
            // FormatException if that is not numeric either.
            if (!int.TryParse(GetFormParam(formParams, ORG_ID_PARAM_NAME), out int orgId))
            {
                orgId = int.Parse(globals.OrgID);
            }
            var language = GetFormParam(formParams, LANGUAGE_PARAM_NAME);
            var signonInfo = new SignonInfoDto
            {
                Language = language,
                OrgId = orgId.ToString()
            };

            var signonManager = _container.GetInstance<ISignonManager>();

            // A decode failure is only logged and leaves the array null, so DoCodeSignon receives
            // an empty token and decides the outcome.
            byte[] unescapedCode = null;
            try
            {
                unescapedCode = HttpServerUtility.UrlTokenDecode(code);
            }
            catch (Exception e)
            {
                logger.Error("methodName: Error decoding grant code:");
                logger.Exception(nameof(ValvoVexAuthorizationServerProvider) + '.' + nameof(GrantAuthorizationCodeToken), e);
            }
            string ssoToken = System.Text.Encoding.UTF8.GetString(unescapedCode ?? Array.Empty<byte>());
            if (!signonManager.DoCodeSignon(signonInfo, globals, ssoToken, codeVerifier))
            {
                // The error text is whatever the sign-on left in the user's ErrorDescription.
                context.SetError("invalid_grant", globals.objUser.ErrorDescription);
                return;
            }

            var claimsIdentity = new ClaimsIdentity(context.Options.AuthenticationType);

            SetSignonClaims(logger, globals, newSession.SessionId, claimsIdentity);
            logger.LogMessage(LogLev.Debug, "Method: GrantAuthorizationCodeToken New session id: " + newSession.SessionId);

            var ticket = new AuthenticationTicket(claimsIdentity, GetTicketProperties());
            context.Validated(ticket);
        }

        /// <summary>
        /// Completes a sign-on with an OTP. The sign-on info comes from the stored MFA token or
        /// from username and password, and the success path can also register the device as
        /// trusted.
        /// </summary>
        private async Task GrantOtpToken(OAuthGrantCustomExtensionContext context)
        {
            var (logger, storage, globsFactory, mfaAccessTokenStorage) = ResolveDependencies(_container);

            var formParams = await GetFormParameters(context.OwinContext);
            var otp = GetFormParam(formParams, "otp");

            var httpContext = GetHttpContextFromOwinContext(context.OwinContext);
            var newSession = storage.IssueNewSession(httpContext);
            var globals = GetGlobals(httpContext, globsFactory, newSession);

            // A null result means GetOtpSignonSettings has already set the mfa_required error.
            var signonInfo = await GetOtpSignonSettings(context, globals, mfaAccessTokenStorage);

            // An empty OTP is refused unless SkipMfaCheck was set on the stored info, which
            // happens only in the security-notice branch below.
            if (signonInfo != null && string.IsNullOrEmpty(otp) && !signonInfo.SkipMfaCheck)
            {
                context.SetError("invalid_grant", globals.objI11N.GetMsg(90509));
                return;
            }

            globals.MFACode = otp;

            // The return comes after MFACode is assigned, but with no sign-on info nothing further
            // runs and the error set earlier stands.
            if (signonInfo == null) return;

            // The MFA check flag is the inverse of SkipMfaCheck, so a token already past its OTP
            // step signs on without one.
            var signonResult = _container.GetInstance<ISignonManager>().DoSignon(signonInfo, globals, !signonInfo.SkipMfaCheck, true, true);
            var mfaAccessToken = "";
            // A user without MFA enabled is refused here even when the sign-on succeeded.
            if (!globals.objUser.IsMFAEnabled())
            {
                context.SetError("invalid_grant", globals.objI11N.GetMsg(90510));
                return;
            }
            if (!signonResult)
            {
                // The client's own MFA token is reused when sent, so retries keep one token;
                // otherwise a new one is created for the response header.
                mfaAccessToken = GetFormParam(formParams, MFA_ACCESS_TOKEN_NAME) ?? mfaAccessTokenStorage.CreateNewToken(signonInfo, GetNewAuthenticationTicket(context), globals);
                string errorDescription;
                if (SignonErrorIndicatesMfaRequired(globals))
                {
                    errorDescription = GetMfaRequiredMessage(globals);
                    var mfaSupportedMethodsInfo = GetMfaSupportedMethodsInfo(globals.objUser);

                    SetMfaRequiredErrorHeader(context.Response.Headers, errorDescription, mfaAccessToken, mfaSupportedMethodsInfo, globals.objUser);
                    // Saving the arguments lets GetOtpSignonSettings reload them through
                    // LoadArgumentsFromSessionIfNeeded on the next otp request.
                    globals.SaveArgumentsToSessionForMFA();
                }
                else if (SignonErrorIndicatesAcceptSecurityNoticeRequired(globals))
                {
                    // Example: a correct OTP but no notice acceptance lands here; the stored token
                    // now skips MFA, so a second otp request with the same token and
                    // accept_security_notice=true passes both the empty-OTP check and DoSignon
                    // without an OTP.
                    signonInfo.SkipMfaCheck = true;
                    mfaAccessTokenStorage.UpdateTokenInfo(mfaAccessToken, signonInfo);
                    errorDescription = GetAcceptSecurityNoticeRequiredErrorMessage(globals);

                    SetAcceptSecurityNoticeRequiredErrorHeader(context.Response.Headers, errorDescription, globals.objUser, mfaAccessToken);
                }
                else
                {
                    errorDescription = GetSignonErrorCommonMessage(globals);
                }

                logger.LogMessage(LogLev.Debug, "Invalid signon result. Method: GrantOtpToken Error: " + errorDescription);

                context.SetError("invalid_grant", errorDescription);
                return;
            }

            // Both must be true: "true" or "True" parse, but "1" or a missing field leave the
            // device untrusted.
            var rememberMfaDevice = bool.TryParse(GetFormParam(formParams, MFA_REMEMBER_THIS_DEVICE), out bool rememberThis);
            Dictionary<string, string> customProps = default;
            if (rememberMfaDevice && rememberThis)
            {
                // A null result simply leaves customProps null, giving an empty property
                // dictionary.
                var trustDeviceToken = globals.objEngine.userEngine.UserAddMFATrustedDevice(globals.OSBrand, globals.AgentBrand);

                if (trustDeviceToken != null)
                {
                    // These become ticket properties, and TokenEndpoint copies them into the token
                    // response; the expiry date uses the current culture's DateTime format.
                    customProps = new Dictionary<string, string>
                    {
                        { MFA_TRUST_DEVICE_TOKEN, trustDeviceToken.Token },
                        { MFA_TRUST_DEVICE_TOKEN_EXPIRE_DATE, trustDeviceToken.ExpireDate.ToString() },
                    };
                }
            }

            // The MFA token is single-use once the sign-on succeeds; the key is null when the
            // sign-on used username and password.
            mfaAccessTokenStorage.Remove(GetFormParam(formParams, MFA_ACCESS_TOKEN_NAME));

            var claimsIdentity = new ClaimsIdentity(context.Options.AuthenticationType);

            // Uses globals.objSession, which GetOtpSignonSettings may have swapped for the session
            // stored with the MFA token, so the logged newSession id can differ from the claim.
            SetSignonClaims(logger, globals, globals.objSession.SessionId, claimsIdentity);
            logger.LogMessage(LogLev.Debug, "Method: GrantOtpToken New sessoin id: " + newSession.SessionId);

            var ticket = new AuthenticationTicket(claimsIdentity, GetTicketProperties(customProps));
            context.Validated(ticket);
        }

        /// <summary>
        /// Chooses the sign-on info: first from a stored MFA token, then from username and password
        /// fields, and otherwise sets an error and returns null.
        /// </summary>
        private static async Task<SignonInfoDto> GetOtpSignonSettings(OAuthGrantCustomExtensionContext context, SILGlobals globals, IMfaAccessTokenStorage mfaAccessTokenStorage)
        {
            var formParams = await GetFormParameters(context.OwinContext);
            var mfaAccessToken = GetFormParam(formParams, MFA_ACCESS_TOKEN_NAME);
            if (!string.IsNullOrEmpty(mfaAccessToken))
            {
                var signonInfo = mfaAccessTokenStorage.GetTokenInfo(mfaAccessToken);
                if (signonInfo != null)
                {
                    if (signonInfo.SessionId != null)
                    {
                        // Continues in the session that started the MFA flow, not the one just
                        // issued, and restores arguments saved there.
                        globals.objSession = signonInfo.SessionId;
                        globals.LoadArgumentsFromSessionIfNeeded();
                    }

                    // Acceptance is sticky: once stored as true it stays true; otherwise it comes
                    // from this request's form.
                    signonInfo.AcceptSecurityNotice = signonInfo.AcceptSecurityNotice || GetFormAcceptNoticeParam(formParams);

                    return signonInfo;
                }
            }

            var loginName = SILUtility.XHTMLUnClean(GetFormParam(formParams, USERNAME_PARAM_NAME));
            var password = SILUtility.XHTMLUnClean(GetFormParam(formParams, PASSWORD_PARAM_NAME));

            if (!string.IsNullOrEmpty(loginName) && !string.IsNullOrEmpty(password))
            {
                return new SignonInfoDto
                {
                    LoginName = loginName,
                    Password = password,
                    OrgId = GetFormParam(formParams, ORG_ID_PARAM_NAME),
                    Language = GetFormParam(formParams, LANGUAGE_PARAM_NAME),
                    SessionId = globals.objSession,
                    AcceptSecurityNotice = GetFormAcceptNoticeParam(formParams),
                };
            }

            // The error is set here, so callers only need to stop on null.
            context.SetError("mfa_required", GetMfaInvalidMessage(globals));
            return null;
        }

        /// <summary>
        /// Writes the username, client IP and IsFromWebApp false into the session, then adds
        /// session, username, institution, IP and nonce claims to the identity.
        /// </summary>
        private static void SetSignonClaims(ILogger logger, SILGlobals globals, string sessionId, ClaimsIdentity claimsIdentity)
        {
            var username = globals.objUser.Username;
            var clientIp = globals.objUser.IPAddress;

            // This will store the Username of the active session in case the (password) grant_type is used
            //   in a later request and isn't avaiable from the MyUsername variable from the OAuth ticket.
            globals.objSession.SetValue("Session-MyUsername", username);

            // This is needed for the session AUTH and guest sign on because the same variable will be used
            //   to re-authenticate the user.
            globals.objSession.SetValue("MyIPAddress", clientIp);

            // This will be used for GET /userinfo and GET /lang to identify whether the request came from the API
            //  or WebApp (which uses these endpoints). If it's the WebApp, we don't need the language data.
            globals.objSession.SetValue("IsFromWebApp", SILUtility.BoolToStr(false));

            claimsIdentity.AddClaim(new Claim(SESSION_ID, sessionId));
            logger.LogMessage(LogLev.Debug, "SetSignonClaims: SessionId=" + sessionId);
            claimsIdentity.AddClaim(new Claim("Session-MyUsername", username));
            claimsIdentity.AddClaim(new Claim("Session-MyInstID", globals.objUser.InstID.ToString()));
            claimsIdentity.AddClaim(new Claim("Session-MyIPAddress", clientIp));
            AddUniqueClaims(claimsIdentity, globals);
        }

        /// <summary>
        /// Callers without globals, such as the refresh grant, get a new SILGlobals initialized
        /// only to supply the nonce value.
        /// </summary>
        private static void AddUniqueClaims(ClaimsIdentity identity, SILGlobals globals = null)
        {
            foreach (var c in identity.Claims.Where(c => c.Type == NONCE_ID))
            {
                identity.TryRemoveClaim(c);
            }

            if (globals == null)
            {
                globals = new SILGlobals();
                globals.InitGlobals();
            }

            identity.AddClaim(new Claim(NONCE_ID, globals.Nonce));
        }

        /// <summary>
        /// Unlike SetSignonClaims, this takes the username, institution and IP claims from session
        /// values rather than from the current user object.
        /// </summary>
        private static AuthenticationTicket GetAuthenticationTicket(ILogger logger, SILGlobals globals, string authType, ISession session)
        {
            var claimsIdentity = new ClaimsIdentity(authType);

            claimsIdentity.AddClaim(new Claim(SESSION_ID, session.SessionId));
            logger.LogMessage(LogLev.Debug, "GetAuthenticationTicket: SessionId=" + session.SessionId);
            claimsIdentity.AddClaim(new Claim("Session-MyUsername", session.GetValue("MyUsername")));
            claimsIdentity.AddClaim(new Claim("Session-MyInstID", session.GetValue("MyInstID")));
            claimsIdentity.AddClaim(new Claim("Session-MyIPAddress", session.GetValue("MyIPAddress")));
            AddUniqueClaims(claimsIdentity, globals);
            return new AuthenticationTicket(claimsIdentity, GetTicketProperties());
        }

        /// <summary>
        /// A null argument gives an empty dictionary; ExpiresUtc is not set here, so expiry is left
        /// to the server options.
        /// </summary>
        private static AuthenticationProperties GetTicketProperties(Dictionary<string, string> customProps = null)
        {
            if (customProps == null)
            {
                customProps = new Dictionary<string, string>();
            }
            return new AuthenticationProperties(customProps)
            {
                AllowRefresh = true,
                IssuedUtc = DateTime.UtcNow,
            };
        }

        private static bool IsValidGrantFormat(OAuthGrantResourceOwnerCredentialsContext context)
        {
            return !string.IsNullOrEmpty(context.UserName) && !string.IsNullOrEmpty(context.Password);
        }

        private static bool IsSessionGrantType(OAuthGrantCustomExtensionContext context)
        {
            return context.GrantType.Equals("session", StringComparison.CurrentCultureIgnoreCase);
        }

        private static bool IsOtpGrantType(OAuthGrantCustomExtensionContext context)
        {
            return context.GrantType.Equals("otp", StringComparison.CurrentCultureIgnoreCase);
        }

        private static bool IsCodeGrantType(OAuthGrantCustomExtensionContext context)
        {
            return context.GrantType.Equals("code", StringComparison.CurrentCultureIgnoreCase);
        }

        private static string GetInvalidGrantErrorMessage(SILGlobals globals)
        {
            return globals.objI11N.GetMsg(20006);
        }

        private static string GetPasswordChangeRequiredMessage(SILGlobals globals)
        {
            return globals.objI11N.GetMsg(90010);
        }

        private static string GetMfaRequiredMessage(SILGlobals globals)
        {
            return globals.objI11N.GetMsg(90507);
        }

        /// <summary>
        /// The password-change message takes precedence over the generic invalid-grant message.
        /// </summary>
        private static string GetSignonErrorCommonMessage(SILGlobals globals)
        {
            if (UserMustChangePassword(globals))
            {
                return GetPasswordChangeRequiredMessage(globals);
            }
            return GetInvalidGrantErrorMessage(globals);
        }

        private static MfaSupportedMethodsHeaderDto GetMfaSupportedMethodsInfo(SILCurrentUser currentUser)
        {
            return new MfaSupportedMethodsHeaderDto
            {
                IsMfaAuthenticatorEnabled = currentUser.IsMFAAuthenticatorEnabled(),
                IsMfaEmailEnabled = currentUser.IsMFAEmailEnabled()
            };
        }

        private static string GetMfaSetupRequiredMessage(SILGlobals globals)
        {
            return globals.objI11N.GetMsg(90522);
        }

        private static string GetMfaInvalidMessage(SILGlobals globals)
        {
            return globals.objI11N.GetMsg(90508);
        }

        private static string GetAcceptSecurityNoticeRequiredErrorMessage(SILGlobals globals)
        {
            return globals.objI11N.GetMsg(90523);
        }

        /// <summary>
        /// Returns all four services; callers discard the ones they do not use with "_".
        /// </summary>
        private static (ILogger, ISessionStorage, IGlobsFactory, IMfaAccessTokenStorage) ResolveDependencies(
            Application.Contracts.IoC.IIocContainer container)
        {
            return (container.GetInstance<ILogger>(),
                container.GetInstance<ISessionStorage>(),
                container.GetInstance<IGlobsFactory>(),
                container.GetInstance<IMfaAccessTokenStorage>());
        }

        private static HttpContextBase GetHttpContextFromOwinContext(IOwinContext context) => context.Get<HttpContextBase>(typeof(HttpContextBase).FullName);

        /// <summary>
        /// SetParams is called first so the factory holds this request, response, session and
        /// application before GetGlobals builds the globals.
        /// </summary>
        private static SILGlobals GetGlobals(HttpContextBase httpContext, IGlobsFactory globsFactory, ISession session)
        {
            globsFactory.SetParams(httpContext.Request, httpContext.Response, session, httpContext.Application);
            return globsFactory.GetGlobals(false);
        }

        /// <summary>
        /// A lookup counts as found only when the username is neither "Anonymous" nor empty; for
        /// example, "Guest" passes, and the caller handles it separately.
        /// </summary>
        private static bool DoSessionLookup(string sessionId, SILGlobals globals, out string sessionUsername, ref string defaultSessionAccessCode)
        {
            sessionUsername = globals.objUser.LookupActiveSession(string.Empty, sessionId, ref globals.OrgID, ref defaultSessionAccessCode);
            return (sessionUsername != "Anonymous") && !string.IsNullOrEmpty(sessionUsername);
        }

        private static string GetGuestEmail(SILGlobals globals, string tempAccessCode)
        {
            var guestPackageInfo = new SILGuestPackageInfo(ref globals);
            guestPackageInfo.LoadPackageInfoFromAccessCode(tempAccessCode);
            return guestPackageInfo.EmailAddr;
        }

        /// <summary>
        /// MustChangePassword is an integer flag converted with IntToBool.
        /// </summary>
        private static bool UserMustChangePassword(SILGlobals globals)
        {
            return (SILUtility.IntToBool(globals.objUser.MustChangePassword));
        }

        private static bool SignonErrorIndicatesMfaRequired(SILGlobals globals)
        {
            return (globals.objUser.ErrorCode == SignonErrorCode.FourFactorAuthorizationRequired);
        }

        private static bool SignonErrorIndicatesMfaSetupRequired(SILGlobals globals)
        {
            return (globals.objUser.ErrorCode == SignonErrorCode.MfaSetupRequired);
        }

        private static bool SignonErrorIndicatesAcceptSecurityNoticeRequired(SILGlobals globals)
        {
            return (globals.objUser.ErrorCode == SignonErrorCode.SignonWithSecurityNoticeRequired);
        }

        /// <summary>
        /// Keys are lowercased and repeated values joined with commas, so "OrgId=1&amp;orgid=2"
        /// reads as orgid "1,2".
        /// </summary>
        private static async Task<Dictionary<string, string>> GetFormParameters(IOwinContext context)
        {
            var output = new Dictionary<string, string>();
            var headerValues = await GetCleanFormParameters(context.Request);

            foreach (var hv in headerValues)
            {
                string val = string.Join(",", hv.Value);
                output.Add(hv.Key.ToLower(), val);
            }
            return output;
        }

        /// <summary>
        /// Every value, including tokens and codes, goes through XHTMLClean before any handler sees
        /// it.
        /// </summary>
        private static async Task<IEnumerable<KeyValuePair<string, string[]>>> GetCleanFormParameters(IOwinRequest request)
        {
            return (from kvp in await request.ReadFormAsync()
                    select new KeyValuePair<string, string[]>(kvp.Key, kvp.Value.Select(val => SILUtility.XHTMLClean(val, true)).ToArray())).ToList();
        }

        /// <summary>
        /// Returns null for a missing key so callers can use ?? defaults.
        /// </summary>
        private static string GetFormParam(Dictionary<string, string> formParams, string key)
        {
            return formParams.ContainsKey(key) ? formParams[key] : null;
        }

        /// <summary>
        /// A missing or unparsable value leaves the out variable at false.
        /// </summary>
        private static bool GetFormAcceptNoticeParam(Dictionary<string, string> formParams)
        {
            bool.TryParse(GetFormParam(formParams, ACCEPT_SECURITY_NOTICE_PARAM_NAME), out bool acceptSecurityNotice);
            return acceptSecurityNotice;
        }

        /// <summary>
        /// The header value has the form "bearer &lt;token&gt;".
        /// </summary>
        private static void AddAuthTokenToRequest(string token, IOwinRequest request)
        {
            var authHeader = new KeyValuePair<string, string[]>(AUTHORIZATION_HEADER_NAME, new string[] { $@"bearer {token}" });
            request.Headers.Add(authHeader);
        }

        private static bool IsTokenRequest(string localUrl)
        {
            return localUrl.EndsWith(TOKEN_URL_PART, StringComparison.InvariantCultureIgnoreCase);
        }

        private static bool IsRevokeTokenRequest(string localUrl)
        {
            return localUrl.EndsWith(TOKEN_REVOKE_URL_PART, StringComparison.InvariantCultureIgnoreCase);
        }

        private static bool IsSendOtpRequest(string localUrl, string requestMethod)
        {
            return localUrl.EndsWith(SEND_OTP_URL_PART, StringComparison.InvariantCultureIgnoreCase) && requestMethod.Equals("POST");
        }

        /// <summary>
        /// Returns null when the body has no fields or the first field has no values.
        /// </summary>
        private static async Task<string> GetTokenToRevokeFromBody(IOwinRequest request)
        {
            var bodyParams = await GetCleanFormParameters(request);
            return bodyParams.FirstOrDefault().Value?.FirstOrDefault();
        }

        private static async Task<string> GetMfaTokenFromBody(IOwinRequest request)
        {
            var bodyParams = await GetCleanFormParameters(request);
            return bodyParams.FirstOrDefault(item => item.Key.Equals(MFA_ACCESS_TOKEN_NAME, StringComparison.OrdinalIgnoreCase)).Value?.FirstOrDefault();
        }

        /// <summary>
        /// The response carries 401 with the mfa_required error, the MFA token, the enabled MFA
        /// methods and the user's organization id.
        /// </summary>
        private static void SetMfaRequiredErrorHeader(IHeaderDictionary headers, string errorDescription, string mfaAccessToken, MfaSupportedMethodsHeaderDto mfaSupportedMethodsInfo, Application.Contracts.Engine.IUser user)
        {
            var userInfo = new SignonUserInfoHeaderDto
            {
                OrgId = user.InstID,
            };

            headers.SetMfaRequiredHeaders(
                HttpStatusCode.Unauthorized,
                SignonErrorCode.FourFactorAuthorizationRequired,
                "mfa_required",
                errorDescription,
                mfaAccessToken,
                mfaSupportedMethodsInfo,
                userInfo);
        }

        /// <summary>
        /// MFA setup required is reported with status 412 and no token.
        /// </summary>
        private static void SetMfaSetupRequiredErrorHeader(IHeaderDictionary headers, string errorDescription)
        {
            headers.SetMfaSetupRequiredHeaders(
                HttpStatusCode.PreconditionFailed,
                SignonErrorCode.MfaSetupRequired,
                "mfa_setup_required",
                errorDescription);
        }

        /// <summary>
        /// The password grant omits the MFA token, so it defaults to empty; the otp grant passes
        /// the token so the client can retry with it.
        /// </summary>
        private static void SetAcceptSecurityNoticeRequiredErrorHeader(IHeaderDictionary headers, string errorDescription, Application.Contracts.Engine.IUser user, string mfaAccessToken = "")
        {
            var userInfo = new SignonUserInfoHeaderDto
            {
                OrgId = user.InstID,
            };

            headers.SetSecurityNoticeAcceptRequiredHeaders(
                HttpStatusCode.BadRequest,
                SignonErrorCode.SignonWithSecurityNoticeRequired,
                "accept_security_notice_required",
                errorDescription,
                mfaAccessToken,
                userInfo);
        }
    }
}
