/*
 * IAppBuilder extensions that place the ValvoVex session, exception and authentication middlewares
 * in the OWIN pipeline. UseValvoVexSession registers two inline middlewares around stage markers.
 * The first only strips the ASP.NET session cookie from /api requests. The second does the
 * per-request work for /api paths: it clears overdue sessions, then answers a pending token revoke
 * or OTP send itself without calling next. Otherwise it checks the identity's SessionId claim
 * against refresh-token and session storage and then initialises globals. The revoke and OTP paths
 * both depend on DTOs that an earlier component stored in the OWIN context under fixed keys.
 */
using Microsoft.Owin;
using Microsoft.Owin.Extensions;
using ValvoVex.DMZ.Core.Session;
using Newtonsoft.Json;
using Owin;
using System;
using System.Net;
using System.Security.Claims;
using System.Web;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.IoC;
using ValvoVex.DMZ.WebApi.Infrastructure.ExceptionHandling;
using ValvoVex.DMZ.WebApi.Auth;
using ValvoVex.DMZ.WebApi.Auth.Revoke;
using ValvoVex.DMZ.WebApi.Auth.Otp;
using ValvoVex.DMZ.WebApi.Auth.Session;
using ValvoVex.DMZ.WebApi.Auth.Tokens;
using ValvoVex.DMZ.WebApi.Infrastructure.Swagger;
using ValvoVex.DMZ.WebApi.Models.Auth;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Middlewares
{
    public static class ValvoVexOwinExtensions
    {
        /// <summary>
        /// Configures the application globals/etc for web app/ValvoVex app to function.
        /// </summary>
        public static void UseValvoVexSession(this IAppBuilder app, IIocContainer container)
        {
            //Must be called first
            app.Use((context, next) =>
            {
                // The cookie is removed from the incoming request's cookie collection through
                // HttpContextBase, so later code handling this request does not see it.
                if (IsApiRequest(context))
                {
                    //Remove the ASP.NET_SessionId cookie because we don't call Session.Abandon in this context.
                    RemoveAspNetSessionCookie(context);
                }
                return next();
            });

            //Configure the auth pipeline stage so we know where our own middlewares are placed.
            app.UseStageMarker(PipelineStage.Authenticate);
            // Katana stage markers: middlewares registered before the Authenticate marker run in
            // that IIS pipeline stage. The middleware registered after these markers runs later,
            // in PreHandlerExecute.
            app.UseStageMarker(PipelineStage.PreHandlerExecute);

            //Globals/etc need to be initialized past the UseOAuthBearerTokens extension.
            app.Use((context, next) =>
            {
                // Non-API requests skip all session and globals handling.
                if (!IsApiRequest(context))
                {
                    return next();
                }

                var sessionStorage = container.GetInstance<ISessionStorage>();
                // Runs on every API request, before the revoke, OTP and session checks.
                sessionStorage.ClearOverdueSessions();

                // A revoke short-circuits the pipeline: the JSON message is written and next is
                // never called.
                if (ExecuteRevokeIfRequired(context, container))
                {
                    context.Response.ContentType = "application/json";
                    return context.Response.WriteAsync(GetTokenRevokeResponse(container));
                }

                // The pattern matches only a non-null result, so a missing OTP DTO falls through
                // to the session checks. A match answers with 200 and the serialized model,
                // without calling next.
                if (ExecuteSendOtpIfRequired(context, container) is SendOtpResponseModel response)
                {
                    context.Response.StatusCode = Convert.ToInt16(HttpStatusCode.OK);
                    context.Response.ContentType = "application/json";
                    return context.Response.WriteAsync(JsonConvert.SerializeObject(response));
                }

                var identity = (ClaimsIdentity) context.Authentication.User.Identity;
                var sessionIdClaim = identity.FindFirst("SessionId");
                // Without a SessionId claim, as on an anonymous request, globals are initialised
                // with no session and the request continues.
                if (sessionIdClaim != null)
                {
                    var sessionId = sessionIdClaim.Value;

                    // Swagger requests skip only the refresh-token check; the session lookup and
                    // validity check below still apply to them.
                    if (!SwaggerConfiguration.IsSwaggerRequest(context) &&
                        !container.GetInstance<IRefreshTokenStorage>().DoesTokenWithSessionIdExists(sessionId))
                    {
                        throw new ValvoVexAuthorizationException(GetMessage(container, 90006));
                    }

                    var session = sessionStorage.GetSession(sessionId);

                    // Claims are copied and globals are set before the validity check, so globals
                    // are initialised even for a request that is then rejected.
                    CheckSessionClaim(identity, session);
                    InitGlobals(container, context, session);

                    // A missing, expired or unauthenticated session throws the same authorization
                    // error as a missing refresh token.
                    if (session == null || session.IsExpired || !session.IsAuthenticated)
                    {
                        throw new ValvoVexAuthorizationException(GetMessage(container, 90006));
                    }
                }
                else
                {
                    InitGlobals(container, context, null);
                }

                return next();
            });
        }

        /// <summary>
        /// Fills session values from claims only where the session value is null or empty, and
        /// never overwrites one. With MyInstID empty and a Session-MyInstID claim of "7", MyInstID
        /// becomes "7"; if it already held "3", it stays "3". A null session is left alone.
        /// </summary>
        private static void CheckSessionClaim(ClaimsIdentity identity, ISession session)
        {
            if (session == null)
            {
                return;
            }
            if (string.IsNullOrEmpty(session.GetValue("MyUsername")))
            {
                var myUsernameClaim = identity.FindFirst("Session-MyUsername");
                if (myUsernameClaim != null)
                {
                    session.SetValue("MyUsername", myUsernameClaim.Value);
                }
            }
            if (string.IsNullOrEmpty(session.GetValue("MyInstID")))
            {
                var myInstIDClaim = identity.FindFirst("Session-MyInstID");
                if (myInstIDClaim != null)
                {
                    session.SetValue("MyInstID", myInstIDClaim.Value);
                }
            }
            if (string.IsNullOrEmpty(session.GetValue("MyIPAddress")))
            {
                var myIPAddressClaim = identity.FindFirst("Session-MyIPAddress");
                if (myIPAddressClaim != null)
                {
                    session.SetValue("MyIPAddress", myIPAddressClaim.Value);
                }
            }
        }

        private static void RemoveAspNetSessionCookie(IOwinContext context)
        {
            GetHttpContextFromOwinContext(context).Request.Cookies.Remove("ASP.NET_SessionId");
        }

        private static bool IsApiRequest(IOwinContext context)
        {
            // StartsWithSegments matches "/api" and "/api/..." but not "/apis".
            return context.Request.Path.StartsWithSegments(new PathString("/api"));
        }

        /// <summary>
        /// Returns true, after revoking, when a RevokeTokenDto was stored under "revokeTokenDto".
        /// Otherwise it returns false and does nothing.
        /// </summary>
        private static bool ExecuteRevokeIfRequired(IOwinContext context, IIocContainer container)
        {
            var revokeTokenDetails = context.Get<RevokeTokenDto>("revokeTokenDto");

            var executeRevoke = revokeTokenDetails != null;
            if (revokeTokenDetails != null)
            {
                container.GetInstance<IRevokeTokenManager>().RevokeToken(revokeTokenDetails, context);
            }
            return executeRevoke;
        }

        /// <summary>
        /// Returns null when no SendOtpDto was stored under "sendOtpDto", and the caller treats
        /// null as no OTP request.
        /// </summary>
        private static SendOtpResponseModel ExecuteSendOtpIfRequired(IOwinContext context, IIocContainer container)
        {
            var sendOtpDto = context.Get<SendOtpDto>("sendOtpDto");
            var executeSendOtp = sendOtpDto != null;
            SendOtpResponseModel response = null;

            if (executeSendOtp)
            {
                response = container.GetInstance<ISendOtpManager>().Send(sendOtpDto, GetHttpContextFromOwinContext(context));
            }
            return response;
        }

        /// <summary>
        /// Configures handling of ValvoVexException(s) into responses.
        /// </summary>
        public static void UseValvoVexExceptionMiddleware(this IAppBuilder app, ILogger logger)
        {
            app.Use<ValvoVexExceptionMiddleware>(logger);
        }

        public static void UseValvoVexAuthenticationMiddleware(this IAppBuilder app)
        {
            app.Use<ValvoVexAuthenticationMiddleware>();
        }


        /// <summary>
        /// Reads HttpContextBase from the OWIN environment by its full type name. It hands the
        /// request, response and application state, plus the given session (possibly null), to the
        /// factory, then calls GetGlobals(true).
        /// </summary>
        private static SILGlobals InitGlobals(IIocContainer container, IOwinContext context, ISession session)
        {
            var httpContext = context.Get<HttpContextBase>(typeof(HttpContextBase).FullName);

            var globalsFactory = container.GetInstance<IGlobsFactory>();
            globalsFactory.SetParams(httpContext.Request, httpContext.Response, session, httpContext.Application);

            return globalsFactory.GetGlobals(true);
        }

        private static string GetMessage(IIocContainer container, int messageId)
        {
            return container.GetInstance<ISILGetMsg>().GetMsg(messageId);
        }

        private static HttpContextBase GetHttpContextFromOwinContext(IOwinContext context)
        {
            return context.Get<HttpContextBase>(typeof(HttpContextBase).FullName);
        }

        /// <summary>
        /// Produces a body of the form {"Message": "..."} holding the text of message 90007.
        /// </summary>
        private static string GetTokenRevokeResponse(IIocContainer container)
        {
            string message = GetMessage(container, 90007);
            return JsonConvert.SerializeObject(new {Message = message });
        }
    }
}
