/*
 * Configures cross-origin handling from two registry values read through RegUtility: CORSEnable
 * picks the mode and CORSOrigins lists the allowed origins. ConfigureAppForCors adds OWIN
 * middleware. Under CORSAll or CORSBasic that middleware allows any origin without credentials,
 * and under CORSCustom it allows only the listed origins, with credentials. ConfigureHttpForCors
 * also turns on Web API's own CORS support, but only for CORSAll. When CORSEnable is absent,
 * neither method changes anything.
 */
using System;
using System.Web.Cors;
using System.Web.Http;
using System.Web.Http.Cors;
using ValvoVex.DMZ.Core;
using Owin;
using Microsoft.Owin.Cors;

namespace ValvoVex.DMZ.WebApi
{
    class CorsConfiguration
    {
        /// <summary>
        /// Cache for the custom policy; it is filled the first time a request needs it and reused
        /// for the life of this object, so later registry edits are not seen.
        /// </summary>
        private CorsPolicy _corsPolicy;

        private CorsPolicy MakeCorsPolicy()
        {
            var policy = new CorsPolicy {AllowAnyMethod = true, AllowAnyHeader = true, SupportsCredentials = true};

            var origins = RegUtility.GetSILRootRegValue("CORSOrigins") as string;
            if (origins != null)
            {
                // Splits on commas only and adds each piece unchanged, so "A,B" gives the origins
                // "A" and "B"; a missing value leaves the origin list empty.
                foreach (var origin in origins.Split(new char[] {','}))
                {
                    policy.Origins.Add(origin);
                }
            }

            return policy;
        }

        private CorsPolicy GetCorsPolicy()
        {
            if (_corsPolicy == null)
            {
                _corsPolicy = MakeCorsPolicy();
            }
            return _corsPolicy;
        }

        /// <summary>
        /// Sets up OWIN pipe level middleware CORS configuration
        /// Reg key Root/CORSEnable selects the CORS mode
        /// Reg key Root/CORSOrigins - comma separated list of allowed origins
        /// </summary>
        public void ConfigureAppForCors(IAppBuilder app)
        {
            object corsEnable = RegUtility.GetSILRootRegValue("CORSEnable");
            if (corsEnable != null)
            {
                var corsType = (CORSEnableType)corsEnable;
                if (corsType == CORSEnableType.CORSAll || corsType == CORSEnableType.CORSBasic)
                {
                    var anyOriginPolicy = new CorsPolicy
                    {
                        AllowAnyOrigin = true,
                        AllowAnyMethod = true,
                        AllowAnyHeader = true,
                        SupportsCredentials = false
                    };
                    var anyOriginOptions = new CorsOptions
                    {
                        PolicyProvider = new CorsPolicyProvider
                        {
                            PolicyResolver = context =>
                            {
                                // Every request gets the same policy object built above.
                                return System.Threading.Tasks.Task.FromResult(anyOriginPolicy);
                            }
                        }
                    };
                    app.UseCors(anyOriginOptions);
                }
                else if (corsType == CORSEnableType.CORSCustom)
                {
                    var corsOptions = new CorsOptions
                    {
                        PolicyProvider = new CorsPolicyProvider
                        {
                            PolicyResolver = context =>
                            {
                                // Resolved on every request, but GetCorsPolicy reads the registry
                                // only the first time.
                                return System.Threading.Tasks.Task.FromResult(GetCorsPolicy());
                            }
                        }
                    };
                    app.UseCors(corsOptions);
                }
            }
        }

        public void ConfigureHttpForCors(HttpConfiguration config)
        {
            object corsEnable = RegUtility.GetSILRootRegValue("CORSEnable");
            if (corsEnable != null)
            {
                var corsType = (CORSEnableType)corsEnable;
                // CORSBasic and CORSCustom are handled by the OWIN middleware alone; only CORSAll
                // also enables Web API CORS for all origins, headers and methods.
                if (corsType == CORSEnableType.CORSAll)
                {
                    var cors = new EnableCorsAttribute("*", "*", "*");
                    config.EnableCors(cors);
                }
            }
        }
    }
}
