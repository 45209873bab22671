/*
 * Returns server information at a versioned serverinfo route. Get sends a new, empty
 * ServerInfoRequest to the injected handler and lets the result converter build the response. The
 * converter maps the ServerInfo DTO to ServerInfoModel through AutoMapper.
 */
using System.Web.Http;
using AutoMapper;
using Microsoft.Web.Http;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.ServerInfo;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Models.ServerInfo;

namespace ValvoVex.DMZ.WebApi.Controllers
{
    /// <summary>
    /// Server Info mapped to api/serverinfo
    /// </summary>
    [ApiVersion("1.0")]
    [RoutePrefix("api/v{version:apiVersion}/serverinfo")]
    public class ServerInfoController : ApiController
    {
        private readonly IRequestResultConverter _resultConverter;
        private readonly IRequestHandler<ServerInfoRequest, ServerInfoResult> _getServerInfoHandler;

        public ServerInfoController(
            IRequestHandler<ServerInfoRequest, ServerInfoResult> getServerInfoHandler,
            IRequestResultConverter resultConverter)
        {
            _getServerInfoHandler = getServerInfoHandler;
            _resultConverter = resultConverter;
        }

        /// <summary>
        /// Gets the server information.
        /// </summary>
        /// <returns>Server Info.</returns>
        [Route("", Name = "ServerInfo")]
        public IHttpActionResult Get()
        {
            // No client input reaches the request, so every call makes the same query.
            var result = _getServerInfoHandler.Handle(new ServerInfoRequest());
            // The non-paged Convert is given only a model selector, and the converter alone
            // decides the shape of the success or error response.
            return _resultConverter.Convert(
                this,
                result,
                r => Mapper.Map<ServerInfoDto, ServerInfoModel>(r.ServerInfo));
        }
    }
}
