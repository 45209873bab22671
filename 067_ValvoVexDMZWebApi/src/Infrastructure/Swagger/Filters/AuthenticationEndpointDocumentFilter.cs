/*
 * Hand-writes Swagger entries for the token, token-revoke and send-OTP endpoints and moves two
 * existing auth paths into the same "Authentication" tag. Each path key is built from
 * swaggerDoc.info.version, so with version "1" the token endpoint becomes "/api/v1/token". The
 * three new entries go in with Add, which under the IDictionary contract throws if the key already
 * exists. The two retagging steps read paths by index and throw KeyNotFoundException if those
 * paths are absent. Response bodies are described by model types passed through schemaRegistry,
 * which makes those models available as schemas in the document.
 */
namespace ValvoVex.DMZ.WebApi.Infrastructure.Swagger.Filters
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.CodeAnalysis;
    using System.Net;
    using System.Net.Http;
    using System.Web.Http.Description;

    using ValvoVex.DMZ.WebApi.Models.Auth;

    using global::Swagger.Net;

    [ExcludeFromCodeCoverage]
    public class AuthenticationEndpointDocumentFilter : IDocumentFilter
    {
        /// <summary>
        /// Works on the assembled document, so the retagging lookups can find paths already built
        /// from the controllers; apiExplorer is not used.
        /// </summary>
        public void Apply(SwaggerDocument swaggerDoc, SchemaRegistry schemaRegistry, IApiExplorer apiExplorer)
        {
            // Read once so that every path added or looked up below uses the same version segment;
            // if the controllers' routes carry a different version, the lookups in AddActAs and
            // IdentityProvidersList fail.
            var version = swaggerDoc.info.version;
            // Each of the three Add calls touches only its own key, so their relative order does
            // not matter, but a second run against the same paths dictionary would throw on the
            // first duplicate.
            AddRequestTokenDoc(swaggerDoc.paths, schemaRegistry, version);
            AddRevokeTokenDoc(swaggerDoc.paths, schemaRegistry, version);
            AddSendOtpDoc(swaggerDoc.paths, schemaRegistry, version);
            AddActAs(swaggerDoc.paths, version);
            IdentityProvidersList(swaggerDoc.paths, version);
        }

        /// <summary>
        /// Describes the single form-encoded POST that issues tokens for four grant types; which
        /// optional fields matter depends on grant_type, so grant_type is the only field marked
        /// required.
        /// </summary>
        private static void AddRequestTokenDoc(IDictionary<string, PathItem> swaggerPaths, SchemaRegistry schemaRegistry, string version)
        {
            // Status codes are keyed as strings of the enum's numeric value, so HttpStatusCode.OK
            // becomes "200". The 400 and 412 responses share the RequestTokenError schema, while
            // 401 is described by RequestTokenMfaError, giving the multi-factor case its own body
            // model.
            swaggerPaths.Add($"/api/v{version}/token", new PathItem
            {
                post = new Operation
                {
                    summary = "Retrieve API token",
                    operationId = "Auth_GetToken",
                    tags = new List<string> { "Authentication" },
                    description = "Retrieve API token",
                    consumes = new List<string> { "application/x-www-form-urlencoded" },
                    parameters = new List<Parameter>
                    {
                        new Parameter
                        {
                            // The enum lists the accepted grant types, and each later parameter's
                            // description names the grant types it applies to; for example, a
                            // "code" request sends code and code_verifier, with language and orgId
                            // as optional extras.
                            type = "string", name = "grant_type", required = true, @in = "formData",
                            description = "Type of authentication used", @enum = new List<object> { "password", "refresh_token", "otp", "code" },
                        },
                        new Parameter
                        {
                            type = "string", name = "username", required = false, @in = "formData",
                            description = "User name. Use with \"password\" or \"otp\" grant_type",
                        },
                        new Parameter
                        {
                            type = "string", name = "password", required = false, @in = "formData",
                            description = "User password. Use with \"password\" or \"otp\" grant_type",
                        },
                        new Parameter
                        {
                            type = "string", name = "language", required = false, @in = "formData",
                            description = "Language to use. Optional. Use with \"password\", \"otp\" or \"code\" grant_type",
                        },
                        new Parameter
                        {
                            type = "string", name = "orgId", required = false, @in = "formData",
                            description = "Organization ID to authenticate against. Optional. Use with \"password\", \"otp\" or \"code\" grant_type",
                        },
                        new Parameter
                        {
                            type = "string", name = "refresh_token", required = false, @in = "formData",
                            description = "Refresh token. Use with \"refresh_token\" grant_type",
                        },
                        new Parameter
                        {
                            type = "string", name = "mfa_access_token", required = false, @in = "formData",
                            description = "Multi-factor authentication access token. Use with \"otp\" grant_type",
                        },
                        new Parameter
                        {
                            type = "string", name = "otp", required = false, @in = "formData",
                            description = "One-time password. Use with \"otp\" grant_type",
                        },
                        new Parameter
                        {
                            type = "string", name = "code", required = false, @in = "formData",
                            description = "Authorization code. Use with \"code\" grant_type",
                        },
                        new Parameter
                        {
                            type = "string", name = "code_verifier", required = false, @in = "formData",
                            description = "Code verifier. Use with \"code\" grant_type",
                        },
                        new Parameter
                        {
                            type = "bool", name = "accept_security_notice", required = false, @in = "formData",
                            description = "Accept security notice. Use with \"password\" or \"otp\" grant_type",
                        },
                        new Parameter
                        {
                            type = "bool", name = "mfa_remember_this_device", required = false, @in = "formData",
                            description = "Multi-factor authentication remember this device. Use with \"otp\" grant_type",
                        },
                        new Parameter
                        {
                            type = "string", name = "mfa_trust_device_token", required = false, @in = "formData",
                            description = "Multi-factor authentication trust device token. Use with \"password\" grant_type",
                        },
                    },
                    responses = new Dictionary<string, Response>
                    {
                        {
                            ((int)HttpStatusCode.OK).ToString(), new Response
                            {
                                description = "Represents successful token request response", schema = schemaRegistry.GetOrRegister(typeof(TokenAcquiredModel)),
                            }
                        },
                        {
                            ((int)HttpStatusCode.BadRequest).ToString(), new Response
                            {
                                description = "Authentication failed error",
                                schema = schemaRegistry.GetOrRegister(typeof(RequestTokenError)),
                            }
                        },
                        {
                            ((int)HttpStatusCode.Unauthorized).ToString(), new Response
                            {
                                description = "Multi-factor authentication required error",
                                schema = schemaRegistry.GetOrRegister(typeof(RequestTokenMfaError)),
                            }
                        },
                        {
                            ((int)HttpStatusCode.PreconditionFailed).ToString(), new Response
                            {
                                description = "Setup multi-factor authentication required error",
                                schema = schemaRegistry.GetOrRegister(typeof(RequestTokenError)),
                            }
                        },
                    },
                },
            });
        }

        /// <summary>
        /// Documents revocation of either an access token or a refresh token through one required
        /// form field; both the 200 and the 401 responses are described by RevokeTokenResponse.
        /// </summary>
        private static void AddRevokeTokenDoc(IDictionary<string, PathItem> swaggerPaths, SchemaRegistry schemaRegistry, string version)
        {
            // Paths are matched as whole keys, so this entry sits beside "/token" rather than
            // under it.
            swaggerPaths.Add($"/api/v{version}/token/revoke", new PathItem
            {
                post = new Operation
                {
                    summary = "Revokes API token",
                    operationId = "Auth_RevokeToken",
                    tags = new List<string> { "Authentication" },
                    description = "Response for Revoke token operation",
                    consumes = new List<string> { "application/x-www-form-urlencoded" },
                    parameters = new List<Parameter>
                    {
                        new Parameter { type = "string", name = "token", required = true, @in = "formData", description = "Access token or Refresh token to revoke" },
                    },
                    responses = new Dictionary<string, Response>
                    {
                        {
                            ((int)HttpStatusCode.OK).ToString(), new Response
                            {
                                description = "OK", schema = schemaRegistry.GetOrRegister(typeof(RevokeTokenResponse)),
                            }
                        },
                        {
                            ((int)HttpStatusCode.Unauthorized).ToString(), new Response
                            {
                                description = "Unauthorized", schema = schemaRegistry.GetOrRegister(typeof(RevokeTokenResponse)),
                            }
                        },
                    },
                },
            });
        }

        /// <summary>
        /// Documents the POST that sends a one-time password; it takes the same mfa_access_token
        /// that the token endpoint's otp grant uses, and success is described by
        /// SendOtpResponseModel.
        /// </summary>
        private static void AddSendOtpDoc(IDictionary<string, PathItem> swaggerPaths, SchemaRegistry schemaRegistry, string version)
        {
            // Unlike on the token endpoint, mfa_access_token is required here because it is this
            // operation's only input.
            swaggerPaths.Add($"/api/v{version}/token/otp", new PathItem
            {
                post = new Operation
                {
                    summary = "Send one-time password",
                    operationId = "Auth_SendOtp",
                    tags = new List<string> { "Authentication" },
                    description = "Response for send otp operation",
                    consumes = new List<string> { "application/x-www-form-urlencoded" },
                    parameters = new List<Parameter>
                    {
                        new Parameter { type = "string", name = "mfa_access_token", required = true, @in = "formData", description = "Multi-factor authentication access token" },
                    },
                    responses = new Dictionary<string, Response>
                    {
                        {
                            ((int)HttpStatusCode.OK).ToString(), new Response
                            {
                                description = "OK", schema = schemaRegistry.GetOrRegister(typeof(SendOtpResponseModel)),
                            }
                        },
                        {
                            ((int)HttpStatusCode.Unauthorized).ToString(), new Response
                            {
                                description = "Unauthorized", schema = schemaRegistry.GetOrRegister(typeof(RevokeTokenResponse)),
                            }
                        },
                    },
                },
            });
        }

        /// <summary>
        /// Retags the POST of the actasadmin path so that it is listed under "Authentication"
        /// alongside the hand-written token endpoints.
        /// </summary>
        private static void AddActAs(IDictionary<string, PathItem> swaggerPaths, string version)
        {
            // Uses the indexer rather than TryGetValue, so a missing path throws
            // KeyNotFoundException; a path without a POST operation leaves path.post null, and the
            // next line then throws.
            var path = swaggerPaths[$"/api/v{version}/auth/actasadmin"];
            // A new list is assigned, so any tags already on this operation are replaced rather
            // than kept alongside "Authentication".
            path.post.tags = new List<string> { "Authentication" };
        }

        /// <summary>
        /// Applies the same retagging as AddActAs, but to the GET operation of the
        /// identityproviders path.
        /// </summary>
        private static void IdentityProvidersList(IDictionary<string, PathItem> swaggerPaths, string version)
        {
            // Throws in the same way when the path is absent or has no GET operation.
            var path = swaggerPaths[$"/api/v{version}/auth/identityproviders"];
            path.get.tags = new List<string> { "Authentication" };
        }
    }
}
