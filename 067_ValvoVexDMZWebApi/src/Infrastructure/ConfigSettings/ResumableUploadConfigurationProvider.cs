/*
 * Exposes the maximum upload chunk size from the WebApiSettings config section, falling back to a
 * default.
 */
using ValvoVex.DMZ.Crosscutting.Contracts;
using System.Collections.Specialized;
using System.Configuration;
namespace ValvoVex.DMZ.WebApi.Infrastructure.ConfigSettings
{
    public class ResumableUploadConfigurationProvider : BaseConfigSettings, IResumableUploadConfigurationProvider
    {   
        /// <summary>
        /// 104857600 = 100 × 1024 × 1024 bytes.
        /// </summary>
        private const long DefaultMaxUploadChunkSize = 104857600L;

        public ResumableUploadConfigurationProvider()
        {
            // A missing section leaves Settings null, so every read returns its default.
            Settings = ConfigurationManager.GetSection("WebApiSettings") as NameValueCollection;
        }

        public long MaxUploadChunkSize
        {
            get
            {
                return GetValue("maxUploadChunkSize", DefaultMaxUploadChunkSize);
            }
            
        }

    }
}
