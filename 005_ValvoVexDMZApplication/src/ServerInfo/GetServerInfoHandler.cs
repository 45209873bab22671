/*
 * Returns server information, the version string from the server info service, to any user who is
 * not a guest. Guests get a WrongUser error with a localized message and code 2020, and no
 * ServerInfo payload.
 */
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.ServerInfo;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.Application.ServerInfo
{
    public class GetServerInfoHandler : IRequestHandler<ServerInfoRequest, ServerInfoResult>
    {
        private readonly IServerInfoService _serverInfoService;
        private readonly ICurrentUser _currentUser;

        private readonly ISILGetMsg _silGetMsg;

        public GetServerInfoHandler(IServerInfoService serverInfoService, ICurrentUser currentUser, ISILGetMsg silGetMsg)
        {
            _serverInfoService = serverInfoService;
            _currentUser = currentUser;
            _silGetMsg = silGetMsg;
        }

        public ServerInfoResult Handle(ServerInfoRequest request)
        {
            var result = new ServerInfoResult();
            // The guest check runs before the service is asked, so a rejected result never holds a
            // version.
            if (_currentUser.IsGuestUser())
            {
                result.SetError(ErrorType.WrongUser, _silGetMsg.GetMsg(90517), 2020);
                return result;
            }
            result.ServerInfo = new ServerInfoDto
            {
                Version = _serverInfoService.GetVersion(),
            };

            return result;
        }
    }
}
