/*
 * Sets up the static AutoMapper configuration, mapping null source collections to null and loading
 * the mapping profiles of the API, handler and key-management layers.
 */
using AutoMapper;
using ValvoVex.DMZ.Application;
using ValvoVex.DMZ.WebApi.Models;

namespace ValvoVex.DMZ.WebApi
{
    public static class AutoMapperConfiguration
    {
        public static void Configure()
        {
            Mapper.Initialize(cfg =>
            {
                cfg.AllowNullCollections = true;

                cfg.AddProfile<ApiModelsMappingProfile>();
                cfg.AddProfile<HandlerModelsMappingConfiguration>();
                cfg.AddProfile<KeyManagementServiceClient.KeyManagementServiceClientMappingConfiguration>();
            });
        }
    }
}
