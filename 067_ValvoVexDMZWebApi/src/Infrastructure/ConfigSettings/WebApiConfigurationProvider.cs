/*
 * Reads the MFA access token timeout from the WebApiSettings section, defaulting to 2.
 */
using System.Collections.Specialized;
using System.Configuration;

namespace ValvoVex.DMZ.WebApi.Infrastructure.ConfigSettings
{
    public class WebApiConfigurationProvider : BaseConfigSettings, IWebApiConfigurationProvider
    {   
        public WebApiConfigurationProvider()
        {
            // A missing section leaves Settings null, so the default is returned.
            Settings = ConfigurationManager.GetSection("WebApiSettings") as NameValueCollection;
        }

        public int MfaAccessTokenTimeout
        {
            get
            {
                return GetValue("mfaAccessTokenTimeout", 2);
            }
            
        }
    }
}
