/*
 * Serves a versioned GET endpoint at api/v{version}/features that is hidden from the API explorer.
 * It returns the injected discovery service's feature map, which pairs each feature name with a
 * nullable flag, as the response body.
 */
namespace ValvoVex.DMZ.WebApi.Controllers
{
    using System.Collections.Generic;
    using System.Web.Http;
    using System.Web.Http.Description;
    using ValvoVex.DMZ.Crosscutting.Contracts;
    using Microsoft.Web.Http;

    [ApiVersion("1.0")]
    [RoutePrefix("api/v{version:apiVersion}/features")]
    [ApiExplorerSettings(IgnoreApi = true)]
    public class FeaturesController : ApiController
    {
        private readonly IFeatureDiscoveryService _featureDiscoveryService;
        public FeaturesController(IFeatureDiscoveryService featureDiscoveryService)
        {
            _featureDiscoveryService = featureDiscoveryService;
        }

        [Route("", Name = "Features")]
        public Dictionary<string, bool?> Get()
        {
            // The dictionary is returned as-is, so Web API serializes it with one entry per
            // feature.
            return _featureDiscoveryService.GetAllFeatures();
        }
    }
}
